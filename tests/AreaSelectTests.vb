Imports System.Reflection
Imports System.Runtime.Serialization

' FillSelect and cod keep their state in module fields, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestBitmaps
    ' An AreaSelect behind the licence check, with the toolbox its field initialiser would make.
    Function NewSelector(Optional ByVal toolbox As AreaToolbox = Nothing) As AreaSelect
        ' GetUninitializedObject runs no constructor and no field initialiser, so every other
        ' field of the selector starts at its default value.
        Dim selector As AreaSelect = CType(FormatterServices.GetUninitializedObject(GetType(AreaSelect)), AreaSelect)
        ' The field is found by name: if it is renamed, GetField returns Nothing and SetValue
        ' throws.
        GetType(AreaSelect).GetField("arToolbox", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .SetValue(selector, If(toolbox, New AreaToolbox))
        Return selector
    End Function

    ' A white bitmap with filled rectangles of one colour.
    Function Drawn(ByVal width As Integer, ByVal height As Integer, ByVal col As Color, ByVal ParamArray rects() As Rectangle) As Bitmap
        ' A new Bitmap starts fully transparent, which is why it is cleared to white before the
        ' rectangles are drawn.
        Dim bit As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(bit), brush As New SolidBrush(col)
            g.Clear(Color.White)
            For Each r As Rectangle In rects
                ' An integer rectangle fills exactly Width × Height pixels, so redRect gives 30 ×
                ' 20 = 600, the area the selection tests expect.
                g.FillRectangle(brush, r)
            Next
        End Using
        Return bit
    End Function

    Function Outline(ByVal selector As AreaSelect, ByVal last As Integer) As Point()
        ' last is the index of the final point, so the array holds last + 1 points, and a last of
        ' -1 gives an empty array.
        Dim points(last) As Point
        For i As Integer = 0 To last
            points(i) = selector.Selectionpoints(i)
        Next
        Return points
    End Function
End Module

Public Class LicenceTests
    <Fact>
    Public Sub WithoutKeyNoComponentIsMadeOrCounted()
        ' A failed constructor must not raise the shared count.
        Dim count As Long = AreaSelect.InstanceCount
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New AreaSelect())
        Assert.StartsWith("License file not found: ", ex.Message)
        Dim container As New System.ComponentModel.Container
        ex = Assert.ThrowsAny(Of Exception)(Function() New AreaSelect(container))
        Assert.StartsWith("License file not found: ", ex.Message)
        ' The component must not be added to the container when the licence check throws.
        Assert.Equal(0, container.Components.Count)
        Assert.Equal(count, AreaSelect.InstanceCount)
    End Sub

    <Fact>
    Public Sub KeyFileWithoutValidKeyIsRefused()
        ' The test writes a key file with bad content beside the assembly, and the Finally removes
        ' it so the other tests still run without one.
        Dim dir As String = IO.Path.GetDirectoryName(GetType(AreaSelect).Module.FullyQualifiedName)
        Dim file As String = IO.Path.Combine(dir, "ImageAreaSelection.AreaSelect.lic")
        IO.File.WriteAllText(file, "no key")
        Try
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New AreaSelect())
            Assert.Equal("License file not valid: ", ex.Message)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class

Public Class SelectionTests
    ''' <summary>
    ''' Covers pixels x 10 to 39 and y 5 to 24, so a click at (15, 8) lies inside it and one at (50,
    ''' 30) outside.
    ''' </summary>
    Private ReadOnly redRect As New Rectangle(10, 5, 30, 20)

    <Fact>
    Public Sub OutlineOfClickedRectangleEnclosesItsPixels()
        Dim selector As AreaSelect = NewSelector()
        Dim last As Integer = selector.SelectUsingOuterSettings(Drawn(60, 40, Color.Red, redRect), New Point(15, 8), 20, 0, 0, 0, Color.Empty)
        ' The return value is the last index of Selectionpoints, here 100 for 101 points, and
        ' AmountOfPoints reports the same number.
        Assert.Equal(100, last)
        Assert.Equal(last, selector.AmountOfPoints)
        Assert.Equal(600.0F, selector.PolygonArea(Outline(selector, last)))
    End Sub

    <Fact>
    Public Sub BranchesOfTheSelection()
        Dim selector As AreaSelect = NewSelector()
        ' Touching the top and left border: the trace starts above the image.
        Dim last As Integer = selector.SelectUsingOuterSettings(Drawn(60, 40, Color.Red, New Rectangle(0, 0, 30, 20)), New Point(5, 5), 20, 0, 0, 0, Color.Empty)
        Assert.Equal(600.0F, selector.PolygonArea(Outline(selector, last)))
        ' An L shape of 550 pixels.
        last = selector.SelectUsingOuterSettings(Drawn(50, 50, Color.Black, New Rectangle(5, 5, 10, 40), New Rectangle(15, 35, 15, 10)), New Point(8, 8), 20, 0, 0, 0, Color.Empty)
        ' 10 × 40 + 15 × 10 = 400 + 150 = 550.
        Assert.Equal(550.0F, selector.PolygonArea(Outline(selector, last)))
        ' From the white background: what is not white around the click.
        last = selector.SelectUsingOuterSettings(Drawn(60, 40, Color.Red, redRect), New Point(15, 8), 20, 0, 1, 0, Color.White)
        ' The 1 in fifth place together with Color.White selects what differs from the white
        ' around the click.
        Assert.Equal(600.0F, selector.PolygonArea(Outline(selector, last)))
        ' Lab, with the component number as the ColorDelta formula (2, CIE-DE1976).
        last = selector.SelectUsingOuterSettings(Drawn(60, 40, Color.Red, redRect), New Point(15, 8), 20, 1, 0, 2, Color.Empty)
        Assert.Equal(600.0F, selector.PolygonArea(Outline(selector, last)))
        ' A wide hole just above the click is traced first; its outline does not enclose the click.
        Dim holed As Bitmap = Drawn(600, 500, Color.Red, New Rectangle(10, 10, 580, 480))
        Using g As Graphics = Graphics.FromImage(holed)
            g.FillEllipse(Brushes.White, 50, 50, 500, 250)
        End Using
        last = selector.SelectUsingOuterSettings(holed, New Point(300, 310), 20, 0, 0, 0, Color.Empty)
        ' 278400 = 580 × 480, the whole red rectangle: the final outline is the outer edge, and
        ' the hole's area is not taken off.
        Assert.Equal(278400.0F, selector.PolygonArea(Outline(selector, last)))
        ' No component chosen (rgb000): nothing matches.
        Assert.Equal(-1, selector.SelectUsingOuterSettings(Drawn(60, 40, Color.Red, redRect), New Point(15, 8), 20, 0, 0, 7, Color.Empty))
        ' When nothing is selected, -1 is both the return value and AmountOfPoints.
        Assert.Equal(-1, selector.AmountOfPoints)
    End Sub
End Class

Public Class MeasureTests
    <Fact>
    Public Sub AreaCentroidAndPerimeterOfKnownPoints()
        Dim selector As AreaSelect = NewSelector()
        Dim square() As Point = {New Point(0, 0), New Point(4, 0), New Point(4, 4), New Point(0, 4)}
        Assert.Equal(16.0F, selector.PolygonArea(square))
        ' Repeating the first point at the end leaves the area at 4 × 4 = 16.
        Assert.Equal(16.0F, selector.PolygonArea({New Point(0, 0), New Point(4, 0), New Point(4, 4), New Point(0, 4), New Point(0, 0)}))
        Assert.Equal(New PointF(2, 2), selector.PolygonCentroid(square))
        ' Called after PolygonCentroid on the square, it gives the same centroid.
        Assert.Equal(New PointF(2, 2), selector.PolygonCentroidafter())
        ' Only chords between every fifth point count, as the line test below shows, so four
        ' points give 0.
        Assert.Equal(0.0, selector.PolygonPerimeter(square))
        ' Chords 0-5 and 5-10 of twelve points on a line: 5 + 5.
        Dim line(11) As Point
        For i As Integer = 0 To 11
            line(i) = New Point(i, 0)
        Next
        Assert.Equal(10.0, selector.PolygonPerimeter(line))
    End Sub
End Class
