''' <summary>
''' The dialog that AreaSelect.SelectUsingToolbox opens. The picture shows the bitmap 1:1: a left
''' click moves curpoint, a right click takes the colour under the pointer as curcolor. The
''' settings are read back only after OK; Cancel or closing the window keeps the earlier ones.
''' </summary>
Friend Class AreaToolbox
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Only builds the controls; initialdate must run before the dialog is shown, since until then
    ''' the picture has no image and the inputs have no selection.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally lets the base form release its resources even when disposing the component
        ' list throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The controls are Friend, so the tests can press, set and click them directly.
    ''' </summary>
    Friend WithEvents pnlPicture As System.Windows.Forms.Panel
    Friend WithEvents picImage As System.Windows.Forms.PictureBox
    Friend WithEvents lblTolerance As System.Windows.Forms.Label
    Friend WithEvents nudTolerance As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblColorSpace As System.Windows.Forms.Label
    Friend WithEvents cboColorSpace As System.Windows.Forms.ComboBox
    Friend WithEvents lblComponents As System.Windows.Forms.Label
    Friend WithEvents cboComponents As System.Windows.Forms.ComboBox
    Friend WithEvents chkFromBackground As System.Windows.Forms.CheckBox
    Friend WithEvents lblColor As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.pnlPicture = New System.Windows.Forms.Panel
        Me.picImage = New System.Windows.Forms.PictureBox
        Me.lblTolerance = New System.Windows.Forms.Label
        Me.nudTolerance = New System.Windows.Forms.NumericUpDown
        Me.lblColorSpace = New System.Windows.Forms.Label
        Me.cboColorSpace = New System.Windows.Forms.ComboBox
        Me.lblComponents = New System.Windows.Forms.Label
        Me.cboComponents = New System.Windows.Forms.ComboBox
        Me.chkFromBackground = New System.Windows.Forms.CheckBox
        Me.lblColor = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.pnlPicture.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlPicture
        '
        Me.pnlPicture.AutoScroll = True
        Me.pnlPicture.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlPicture.Controls.Add(Me.picImage)
        Me.pnlPicture.Location = New System.Drawing.Point(8, 8)
        Me.pnlPicture.Size = New System.Drawing.Size(400, 400)
        '
        'picImage
        '
        Me.picImage.Location = New System.Drawing.Point(0, 0)
        Me.picImage.Cursor = System.Windows.Forms.Cursors.Cross
        '
        'lblTolerance
        '
        Me.lblTolerance.Location = New System.Drawing.Point(416, 8)
        Me.lblTolerance.Size = New System.Drawing.Size(160, 16)
        Me.lblTolerance.Text = "Tolerance"
        '
        'nudTolerance
        '
        Me.nudTolerance.Location = New System.Drawing.Point(416, 26)
        Me.nudTolerance.Maximum = New Decimal(255)
        Me.nudTolerance.Size = New System.Drawing.Size(160, 20)
        '
        'lblColorSpace
        '
        Me.lblColorSpace.Location = New System.Drawing.Point(416, 56)
        Me.lblColorSpace.Size = New System.Drawing.Size(160, 16)
        Me.lblColorSpace.Text = "Colour space"
        '
        'cboColorSpace
        '
        Me.cboColorSpace.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboColorSpace.Items.AddRange(New Object() {"RGB", "Lab", "Lab rotated", "HSL", "HSB", "LCH", _
            "Luv", "YCbCr", "YUV", "CMYK", "XYZ", "Hunter Lab", "Yxy"})
        Me.cboColorSpace.Location = New System.Drawing.Point(416, 74)
        Me.cboColorSpace.Size = New System.Drawing.Size(160, 21)
        '
        'lblComponents
        '
        Me.lblComponents.Location = New System.Drawing.Point(416, 104)
        Me.lblComponents.Size = New System.Drawing.Size(160, 16)
        Me.lblComponents.Text = "Components"
        '
        'cboComponents
        '
        Me.cboComponents.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboComponents.Items.AddRange(New Object() {"111", "110", "101", "100", "011", "010", "001", "000"})
        Me.cboComponents.Location = New System.Drawing.Point(416, 122)
        Me.cboComponents.Size = New System.Drawing.Size(160, 21)
        '
        'chkFromBackground
        '
        Me.chkFromBackground.Location = New System.Drawing.Point(416, 152)
        Me.chkFromBackground.Size = New System.Drawing.Size(160, 20)
        Me.chkFromBackground.Text = "From background"
        '
        'lblColor
        '
        Me.lblColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblColor.Location = New System.Drawing.Point(416, 182)
        Me.lblColor.Size = New System.Drawing.Size(160, 40)
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(416, 352)
        Me.btnOK.Size = New System.Drawing.Size(76, 24)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(500, 352)
        Me.btnCancel.Size = New System.Drawing.Size(76, 24)
        Me.btnCancel.Text = "Cancel"
        '
        'AreaToolbox
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(584, 416)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.pnlPicture, Me.lblTolerance, _
            Me.nudTolerance, Me.lblColorSpace, Me.cboColorSpace, Me.lblComponents, Me.cboComponents, _
            Me.chkFromBackground, Me.lblColor, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Area toolbox"
        Me.pnlPicture.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

    Public curcolor As Color
    Public curpoint As Point
    ''' <summary>
    ''' initialdate copies this into nudTolerance, whose range is 0 to 255, and the NumericUpDown
    ''' throws for a value outside it.
    ''' </summary>
    Public Tolerance As Integer = 20
    ''' <summary>
    ''' An index into the thirteen entries of cboColorSpace (0 to 12). ColorSpaceComponents indexes
    ''' the eight masks of cboComponents, 0 for "111" down to 7 for "000". An index out of range
    ''' throws when initialdate selects it.
    ''' </summary>
    Public ColrSpaceType As Integer
    Public ColorSpaceComponents As Integer
    ''' <summary>
    ''' Only the value 1 ticks chkFromBackground, and after OK it is read back as 1 or 0.
    ''' </summary>
    Public InrangeOrFrombackgr As Integer
    Public Cancel As Boolean
    ' The colour picked while the dialog is open; it becomes curcolor on OK.
    Private pickcolor As Color

    ''' <summary>
    ''' Writes curcolor, not pickcolor. Set before initialdate, the colour carries into the dialog.
    ''' Set while the dialog is open, it is overwritten by pickcolor when OK closes it.
    ''' </summary>
    Public WriteOnly Property EyedropperColor() As Color
        Set(ByVal Value As Color)
            curcolor = Value
            lblColor.BackColor = Value
        End Set
    End Property

    ' Fills the dialog before it opens: the bitmap, the seed point and the settings in force.
    ' Returns 1 when (x, y) lies on the bitmap, else 0.
    Public Function initialdate(ByVal x As Integer, ByVal y As Integer, ByVal bit As Bitmap) As Integer
        picImage.Image = bit
        picImage.Size = bit.Size
        curpoint = New Point(x, y)
        nudTolerance.Value = Tolerance
        cboColorSpace.SelectedIndex = ColrSpaceType
        cboComponents.SelectedIndex = ColorSpaceComponents
        chkFromBackground.Checked = (InrangeOrFrombackgr = 1)
        pickcolor = curcolor
        lblColor.BackColor = curcolor
        ' For example, x = 60 on a bitmap 60 pixels wide lies off it and gives 0.
        If x >= 0 And y >= 0 And x < bit.Width And y < bit.Height Then
            Return 1
        End If
        Return 0
    End Function

    Private Sub picImage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picImage.MouseDown
        If e.Button = MouseButtons.Left Then
            curpoint = e.Location
        ElseIf e.Button = MouseButtons.Right Then
            ' The picture box has the bitmap's size and sits at the panel origin, so the mouse
            ' position indexes the pixel directly. The cast needs initialdate to have set the
            ' image.
            pickcolor = CType(picImage.Image, Bitmap).GetPixel(e.X, e.Y)
            lblColor.BackColor = pickcolor
        End If
    End Sub

    Private Sub AreaToolbox_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Closing with the window's close box leaves DialogResult as Cancel, so only the OK button
        ' copies the inputs back.
        Cancel = (DialogResult <> DialogResult.OK)
        If Not Cancel Then
            Tolerance = CInt(nudTolerance.Value)
            ColrSpaceType = cboColorSpace.SelectedIndex
            ColorSpaceComponents = cboComponents.SelectedIndex
            InrangeOrFrombackgr = IIf(chkFromBackground.Checked, 1, 0)
            curcolor = pickcolor
        End If
    End Sub

End Class
