' Selects a color region of a bitmap and measures outline polygons, as a licensed designer
' component. SelectUsingOuterSettings or SelectUsingToolbox clones the caller's bitmap, stores the
' tolerance, color-space and reference-color settings in fields, and passes them to
' FillSelect.areaselection, whose value is kept for AmountOfPoints. The toolbox dialog is created
' with each instance and holds the last chosen settings, which the read-only properties,
' ColorDifference and Labcurcolor read back. PolygonArea and PolygonCentroid first build the
' closed array pf through ptopf, and the "after" variants reuse that array, so they must follow
' one of those calls.
Imports System.ComponentModel

''' <summary>
''' LicenseManager.Validate in the parameterless constructor asks the provider named here for the
''' license.
''' </summary>
<LicenseProvider(GetType(MyCustomLicenseProvider))> _
Public Class AreaSelect
    Inherits System.ComponentModel.Component

#Region " Component Designer generated code "

    ''' <summary>
    ''' Chains to the parameterless constructor so the license check and ID assignment run, then
    ''' joins the container so the container disposes it.
    ''' </summary>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)

        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If container IsNot Nothing Then
            container.Add(Me)
        End If


    End Sub


    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        ' Try/Finally makes sure the base disposal runs even if disposing the toolbox, bitmap
        ' clone or license throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
                arToolbox.Dispose()
                If Not (bitmp Is Nothing) Then bitmp.Dispose()
                If Not (_license Is Nothing) Then _license.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try

    End Sub
    Private Sub InitializeComponent()
        'let the component designer do it's job
        components = New System.ComponentModel.Container
    End Sub 'InitializeComponent
#End Region

    ''' <summary>
    ''' Set in the constructor and released in Dispose.
    ''' </summary>
    Private _license As MyCustomLicense = Nothing
    ' Unique identifier for each instance created of this class
    Dim Shared NextInstanceID As Integer = 0
    ' The instance ID of this instance of this class
    Public ReadOnly InstanceID As Integer

    'Shared variable 'class public counter' variable
    Private Shared ClassInstanceCount As Long = 0
    ''' <summary>
    ''' Owned by this instance and disposed with it; its state persists between SelectUsingToolbox
    ''' calls.
    ''' </summary>
    Private arToolbox As New AreaToolbox
    ''' <summary>
    ''' Private clone of the last input bitmap, so the fill never works on the caller's image; the
    ''' previous clone is disposed before each replacement.
    ''' </summary>
    Private bitmp As Bitmap
    Private toler As Integer = 20
    Private Colormod As Integer
    Private InrangeOrFromback As Integer
    Private ColorComp As Integer
    Private pixarg As Color
    Private result As Integer
    Private X As Integer
    Private Y As Integer
    ''' <summary>
    ''' Closed polygon built by ptopf, with the last point equal to the first; PolygonAreaafter and
    ''' PolygonCentroidafter fail while it is still Nothing.
    ''' </summary>
    Private pf() As PointF

    'Build the constructor...
    Public Sub New()

        ' Validate throws a LicenseException when no license can be granted, so construction stops
        ' there.
        _license = CType(LicenseManager.Validate(GetType(AreaSelect), Me), MyCustomLicense)
        If _license Is Nothing Then
        Else
            If _license.evaluation Then
                Dim s As String = "It is evaluation version of component 'Image Area Selection'. " & _
                   "To obtain full version refer to component developer firm Prinera by " & _
                   "E-mail: sales@vendor.example"
                MessageBox.Show(s)
            End If
        End If

        'Required by the component designer
        InitializeComponent()

        ' Store the ID of this instance of this class
        InstanceID = NextInstanceID
        ' Increment the ID for the next instance 
        NextInstanceID += 1

        ' Increment the public instance counter
        ClassInstanceCount += 1
    End Sub

    'Shared property that returns the number of instances of this class
    Public Shared ReadOnly Property InstanceCount() As Long
        Get
            ' Counts constructions only; Dispose does not lower it.
            Return ClassInstanceCount
        End Get
    End Property

    Public WriteOnly Property EyedropperColor() As Color  'v.0.2.2 30.12.03
        Set(ByVal Value As Color)
            arToolbox.EyedropperColor = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Description("Identifies the contact name.")> _
    <System.ComponentModel.Category("Properties")> _
    Public ReadOnly Property currentcolor() As Color  'v.0.2.2 30.12.03
        Get
            Return arToolbox.curcolor
        End Get
    End Property
    ''' <summary>
    ''' These getters forward to the toolbox, so they show the last dialog settings, not values
    ''' passed to SelectUsingOuterSettings.
    ''' </summary>
    Public ReadOnly Property InrangeOrFrombackgr() As Integer   'v.0.2.2 30.12.03
        Get
            Return arToolbox.InrangeOrFrombackgr
        End Get
    End Property
    Public ReadOnly Property Tolerance() As Integer   'v.0.2.2 30.12.03
        Get
            Return arToolbox.Tolerance
        End Get
    End Property
    Public ReadOnly Property ColrSpaceType() As Integer   'v.0.2.2 06.01.04
        Get
            Return arToolbox.ColrSpaceType
        End Get
    End Property
    Public ReadOnly Property ColorSpaceComponents() As Integer   'v.0.2.2 07.01.04
        Get
            Return arToolbox.ColorSpaceComponents
        End Get
    End Property
    ''' <summary>
    ''' Every setting comes from the caller and the toolbox is not consulted; bit is only cloned, so
    ''' the ByRef argument is never reassigned.
    ''' </summary>
    Public Function SelectUsingOuterSettings(ByRef bit As Bitmap, _
        ByVal clickpoint As Point, _
        ByVal tolerance As Integer, _
        ByVal colorModel As Integer, _
        ByVal InrangeOrFrombackgr As Integer, _
        ByVal ColorComponents As Integer, _
        ByVal BackColor As Color) As Integer  'v.0.2.2 30.12.03

        X = clickpoint.X
        Y = clickpoint.Y
        ' Releases the previous clone's GDI resources before the field is overwritten.
        If Not (bitmp Is Nothing) Then bitmp.Dispose()
        bitmp = CType(bit.Clone, Bitmap)
        toler = tolerance
        Colormod = colorModel
        InrangeOrFromback = InrangeOrFrombackgr
        ColorComp = ColorComponents
        pixarg = BackColor
        result = FillSelect.areaselection( _
                        bitmp, X, Y, toler, Colormod, InrangeOrFromback, ColorComp, pixarg)
        Return result
    End Function

    ''' <summary>
    ''' Returns the fill result as a string, or "-1" when the dialog is cancelled.
    ''' </summary>
    Public Function SelectUsingToolbox(ByRef bit As Bitmap, _
                                       ByVal clickpoint As Point) As String     'v.0.2.2 30.12.03
        If Not (bitmp Is Nothing) Then bitmp.Dispose()
        bitmp = CType(bit.Clone, Bitmap)
        Dim point As Point
        ' The dialog gets the click point and the clone and runs modally; the point used for the
        ' fill is the toolbox's curpoint, which may differ from clickpoint.
        arToolbox.initialdate(clickpoint.X, clickpoint.Y, bitmp)
        arToolbox.ShowDialog()
        ' On Cancel the previous settings and the previous selection are kept, and -1 says that
        ' nothing was selected.
        If arToolbox.Cancel = False Then
            toler = arToolbox.Tolerance
            Colormod = arToolbox.ColrSpaceType
            InrangeOrFromback = arToolbox.InrangeOrFrombackgr
            ColorComp = arToolbox.ColorSpaceComponents
            pixarg = arToolbox.curcolor
            point = arToolbox.curpoint
        Else
            Return CStr(-1)
        End If
        result = FillSelect.areaselection(bitmp, point.X, point.Y, toler, _
                    Colormod, InrangeOrFromback, ColorComp, pixarg)
        Return CStr(result)
    End Function
    Public ReadOnly Property AmountOfPoints() As Integer
        Get
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Compares col with the toolbox's current color through DeltaOfColors, using the toolbox's
    ''' ColorSpaceComponents setting and the R, G, B bytes of both colors.
    ''' </summary>
    Public ReadOnly Property ColorDifference(ByVal col As Color) As Double 'v.0.2.2 30.12.03
        Get
            Dim cur_col As Color = arToolbox.curcolor
            Return DeltaOfColors( _
                    arToolbox.ColorSpaceComponents, cur_col.R, cur_col.G, cur_col.B, _
                    col.R, col.G, col.B)
        End Get
    End Property
    ''' <summary>
    ''' Trapezoid (shoelace) sum over consecutive pf pairs; the closing point in pf supplies the
    ''' last edge. Square (0,0),(2,0),(2,2),(0,2),(0,0): the terms are 0, 0, (0-2)*(2+2)/2 = -4 and
    ''' 0, so the area is 4.
    ''' </summary>
    Public Function PolygonAreaafter() As Single   'v.0.2.2 01.01.04
        Dim Sum As Single = 0
        Dim npt As Integer
        For npt = 0 To UBound(pf) - 1
            Sum += (pf(npt + 1).X - pf(npt).X) * (pf(npt + 1).Y + pf(npt).Y) / 2
        Next
        Return Math.Abs(Sum)
    End Function
    Public Function PolygonArea(ByVal p() As Point) As Single   'v.0.2.2 01.01.04
        ptopf(p)
        Return PolygonAreaafter()
    End Function
    ''' <summary>
    ''' Copies p into pf, adding p(0) at the end when the first and last points differ, so four open
    ''' points become five; an empty array throws at p(0).
    ''' </summary>
    Sub ptopf(ByRef p() As Point)   'v.0.2.2 01.01.04
        Dim cnt As Integer = p.Length

        Dim n As Integer

        Dim n1 As Integer = cnt - 1
        If Not (p(0).X = p(n1).X) Or Not (p(0).Y = p(n1).Y) Then
            ReDim pf(0 To cnt)
            pf(cnt) = p(0)
        Else
            ReDim pf(0 To n1)
        End If
        For n = 0 To n1
            pf(n) = p(n)
        Next
    End Sub
    Public Function PolygonCentroid(ByVal p() As Point) As PointF   'v.0.2.2 01.01.04
        ptopf(p)
        Return PolygonCentroidafter()
    End Function
    ''' <summary>
    ''' Sums (xi+xi+1)*Ai and (yi+yi+1)*Ai with the cross term Ai, then divides by six times the
    ''' area. For the square above, the A terms are 0, 4, 4, 0, both sums are 24, and 24/(6*4) gives
    ''' (1,1); a zero area gives non-finite Single results.
    ''' </summary>
    Public Function PolygonCentroidafter() As PointF    'v.0.2.2 01.01.04
        Dim i As Integer
        Dim x As Single = 0
        Dim y As Single = 0
        Dim A As Single

        For i = 0 To pf.Length - 2
            A = pf(i).X * pf(i + 1).Y - pf(i + 1).X * pf(i).Y

            x += (pf(i).X + pf(i + 1).X) * A
            y += (pf(i).Y + pf(i + 1).Y) * A
        Next
        A = PolygonAreaafter()
        x /= 6 * A
        y /= 6 * A
        ' PolygonAreaafter is unsigned, so a clockwise outline yields negated sums; flipping both
        ' coordinates restores them for points with positive X.
        If x < 0 Then
            x = -x
            y = -y
        End If
        Return New PointF(x, y)
    End Function
    ''' <summary>
    ''' Works on p directly, not on pf, and sums straight distances between every fifth point
    ''' without closing the loop; with 12 points, ncnt is 10 and only segments 0-5 and 5-10 are
    ''' measured.
    ''' </summary>
    Public Function PolygonPerimeter(ByVal p() As Point) As Double  'v.0.2.2 01.01.04
        Dim cnt As Integer = p.Length
        Dim i As Integer
        Dim perim As Double
        Dim x1, x2, y1, y2 As Double
        Dim ncnt As Integer = cnt - 2
        For i = 0 To ncnt - 5 Step 5
            x1 = p(i).X
            x2 = p(i + 5).X
            y1 = p(i).Y
            y2 = p(i + 5).Y
            perim = perim + Math.Sqrt(((x1 - x2) * (x1 - x2)) + ((y1 - y2) * (y1 - y2)))
        Next
        Return perim
    End Function

    ''' <summary>
    ''' Converts the toolbox's current color into the space chosen by ColrSpaceType and returns the
    ''' three fields of the resulting HSB value through the ByRef arguments.
    ''' </summary>
    Public Sub Labcurcolor(ByRef Lcurcolor As Double, ByRef acurcolor As Double, _
               ByRef bcurcolor As Double)
        Dim cur_col As Color = arToolbox.curcolor
        Dim ColorCurspace As Integer = arToolbox.ColrSpaceType
        Dim currentcolor As HSB
        ' Raw R, G, B remain the result when the type code matches no case below, such as 0.
        currentcolor.Hue = cur_col.R
        currentcolor.Saturation = cur_col.G
        currentcolor.Brightness = cur_col.B
        Select Case ColorCurspace
            Case 1, 2  'Lab or L*a*b*
                currentcolor = RGBtoLAB(cur_col.R, cur_col.G, cur_col.B)
            Case 3 'HSL or RGBtoHSL
                currentcolor = RGBtoHSL(cur_col.R, cur_col.G, cur_col.B)
            Case 4  'HSB or RGBtoHSB
                currentcolor = RGBtoHSB(cur_col.R, cur_col.G, cur_col.B)
            Case 9
                currentcolor = RGBtoCMYK(cur_col.R, cur_col.G, cur_col.B)
            Case 5
                currentcolor = RGBtoCH(cur_col.R, cur_col.G, cur_col.B)
            Case 6
                currentcolor = RGBtoLUV(cur_col.R, cur_col.G, cur_col.B)
            Case 7
                currentcolor = RGBtoYCbCr(cur_col.R, cur_col.G, cur_col.B)
            Case 8
                currentcolor = RGBtoYUV(cur_col.R, cur_col.G, cur_col.B)
            Case 10
                currentcolor = RGBtoXYZ(cur_col.R, cur_col.G, cur_col.B)
            Case 11
                currentcolor = RGBtoHunter(cur_col.R, cur_col.G, cur_col.B)
            Case 12
                currentcolor = RGBtoYxy(cur_col.R, cur_col.G, cur_col.B)
        End Select
        Lcurcolor = currentcolor.Hue
        acurcolor = currentcolor.Saturation
        bcurcolor = currentcolor.Brightness
    End Sub
    ''' <summary>
    ''' Reads FillSelect.outlinepoints, not any field of this instance.
    ''' </summary>
    Public Function Selectionpoints(ByVal i As Integer) As Point
        Return FillSelect.outlinepoints(i)
    End Function
End Class
