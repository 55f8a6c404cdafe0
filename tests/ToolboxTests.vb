''' <summary>
''' Drives the AreaToolbox dialog through AreaSelect. A handler on Shown presses the picture, sets
''' the inputs and clicks OK or Cancel, so the dialog opened by SelectUsingToolbox closes without a
''' user. The tests then check the string result, the outline and the settings copied back. Without
''' opening the dialog, they also check the colour difference and the colour-space conversion the
''' selector takes from toolbox fields set directly.
''' </summary>
Public Class ToolboxTests
    Private Shared Sub Press(ByVal ctl As Control, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        ' OnMouseDown is protected, so reflection invokes it; it raises MouseDown and thus runs
        ' the dialog's picImage_MouseDown.
        GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .Invoke(ctl, New Object() {New MouseEventArgs(button, 1, x, y, 0)})
    End Sub

    <Fact>
    Public Sub SelectsWithWhatTheDialogHoldsAfterOK()
        Dim toolbox As New AreaToolbox
        Dim selector As AreaSelect = NewSelector(toolbox)
        AddHandler toolbox.Shown, Sub()
                                      ' (50, 30) is white, outside the red rectangle, so white
                                      ' becomes the selector's colour after OK.
                                      Press(toolbox.picImage, MouseButtons.Right, 50, 30)
                                      ' Moves the seed into the rectangle: the selection's area of
                                      ' 600 shows that the dialog's point replaces the (50, 30)
                                      ' passed in.
                                      Press(toolbox.picImage, MouseButtons.Left, 15, 8)
                                      toolbox.nudTolerance.Value = 30
                                      ' Index 3 is "HSL", and components index 1 is "110".
                                      toolbox.cboColorSpace.SelectedIndex = 3
                                      toolbox.cboComponents.SelectedIndex = 1
                                      toolbox.chkFromBackground.Checked = True
                                      toolbox.btnOK.PerformClick()
                                  End Sub
        Dim bit As Bitmap = Drawn(60, 40, Color.Red, New Rectangle(10, 5, 30, 20))
        ' SelectUsingToolbox returns the last index as a string, "100" for this rectangle.
        Assert.Equal("100", selector.SelectUsingToolbox(bit, New Point(50, 30)))
        Assert.Equal(600.0F, selector.PolygonArea(Outline(selector, 100)))
        Assert.Equal(Color.White.ToArgb(), selector.currentcolor.ToArgb())
        Assert.Equal(30, selector.Tolerance)
        Assert.Equal(3, selector.ColrSpaceType)
        Assert.Equal(1, selector.ColorSpaceComponents)
        Assert.Equal(1, selector.InrangeOrFrombackgr)
    End Sub

    <Fact>
    Public Sub CancelKeepsTheEarlierSettingsAndSelection()
        Dim toolbox As New AreaToolbox
        Dim selector As AreaSelect = NewSelector(toolbox)
        AddHandler toolbox.Shown, Sub()
                                      toolbox.nudTolerance.Value = 99
                                      toolbox.cboComponents.SelectedIndex = 7
                                      toolbox.btnCancel.PerformClick()
                                  End Sub
        Dim bit As Bitmap = Drawn(60, 40, Color.Red, New Rectangle(10, 5, 30, 20))
        ' A first selection is made so the test can show that Cancel leaves it in place.
        Dim last As Integer = selector.SelectUsingOuterSettings(bit, New Point(15, 8), 20, 0, 0, 0, Color.Empty)
        ' Cancel gives "-1" yet keeps the earlier outline, tolerance 20 and components 0, not the
        ' 99 and 7 set in the dialog.
        Assert.Equal("-1", selector.SelectUsingToolbox(bit, New Point(50, 30)))
        Assert.Equal(last, selector.AmountOfPoints)
        Assert.Equal(600.0F, selector.PolygonArea(Outline(selector, last)))
        Assert.Equal(20, selector.Tolerance)
        Assert.Equal(0, selector.ColorSpaceComponents)
    End Sub

    <Fact>
    Public Sub ColorDifferenceOfTheEyedropperColor()
        Dim toolbox As New AreaToolbox
        Dim selector As AreaSelect = NewSelector(toolbox)
        selector.EyedropperColor = Color.Red
        ' ColorDifference takes its formula from the toolbox's ColorSpaceComponents, and the
        ' expected value below is the one for 2.
        toolbox.ColorSpaceComponents = 2
        ' CIE-DE1976 of red (53.2329, 80.1093, 67.2201) and blue (32.3026, 79.1967, -107.8637).
        Assert.Equal(176.333, selector.ColorDifference(Color.Blue), 3)
    End Sub

    <Fact>
    Public Sub ToolboxColorInAColorSpace()
        Dim toolbox As New AreaToolbox
        Dim selector As AreaSelect = NewSelector(toolbox)
        Dim L, a, b As Double
        selector.EyedropperColor = Color.White
        toolbox.ColrSpaceType = 1
        selector.Labcurcolor(L, a, b)
        Assert.Equal(100.0, L, 3)
        Assert.Equal(0.0, a, 1)
        Assert.Equal(0.0, b, 1)
        selector.EyedropperColor = Color.FromArgb(10, 20, 30)
        ' Space 0 passes the RGB values through unchanged.
        toolbox.ColrSpaceType = 0
        selector.Labcurcolor(L, a, b)
        Assert.Equal({10.0, 20.0, 30.0}, {L, a, b})
        ' A grey has no colour difference in YPbPr either.
        Assert.Equal(0.0, hsbmod.RGBtoYPbPr(128, 128, 128).Brightness, 6)
    End Sub
End Class
