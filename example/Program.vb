' Selects the area around a point of an image and prints its outline and measures.
' Usage: Example.exe image x y
Module Program
    Sub Main(ByVal args() As String)
        Dim bit As New Bitmap(args(0))
        Dim selector As New AreaSelect()
        Dim last As Integer = selector.SelectUsingOuterSettings(bit, New Point(CInt(args(1)), CInt(args(2))), _
            20, 0, 0, 0, Color.Empty)
        Console.WriteLine("Points: " & selector.AmountOfPoints)
        If last < 0 Then Return
        Dim points(last) As Point
        For i As Integer = 0 To last
            points(i) = selector.Selectionpoints(i)
            Console.WriteLine(points(i).X & ", " & points(i).Y)
        Next
        Console.WriteLine("Area: " & selector.PolygonArea(points))
        Console.WriteLine("Centroid: " & selector.PolygonCentroid(points).ToString())
        Console.WriteLine("Perimeter: " & selector.PolygonPerimeter(points))
    End Sub
End Module
