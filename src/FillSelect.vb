''' <summary>
''' All state lives in module fields shared by every call, so one selection must finish before
''' another starts on any thread.
''' </summary>
Module FillSelect
 Private linelength As Integer
 Public outlinepoints() As Point
#Region "unused"
#Region "APIs"
 Private Declare Function GetPixel Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer) As Integer

 Private Const RMask As Integer = 255
 Private Const GMask As Integer = 65280
 Private Const BMask As Integer = &HFF0000

#End Region

 Private Structure POINTAPI
  Dim x As Integer
  Dim y As Integer
 End Structure
 Private Const WINDING As Short = 2
 ' contains the min and max Red, Green and Blue 
 ' values within the range set by the RGBdelta value
 Private ggmin As Integer
 Private rrmin As Integer
 Private bbmin As Integer
 Private ggmax As Integer
 Private rrmax As Integer
 Private bbmax As Integer
 '/ contains the min and max Luminace, Saturation
 '/ and hue values within the range set by the 
 '/ hsldelta value
 Private lMin As Single
 Private sMin As Single
 Private hMin As Single
 Private hMax As Single
 Private sMax As Single
 Private lMax As Single

 '/ stores the integer value of the radial
 '/ sampling delta percentage
 Private rgbdelta As Integer
 Private hsldelta As Double
 '/ array of POINTAPI values holding the
 '/ start points found above the click
 Private startpoints As POINTAPI()
#End Region
 '/ array that stores whether pixels are in
 '/ the matched object (1) or not (0) and
 '/ whether they have been tested or not (-10)
 '/ (Integers used to allow for flexibility in the
 '/ event other values are required to be
 '/ saved with this array)

 ' '
 ' Name: Model
 ' Usage: Private Model() As Integer;
 ' Function: Hold temporory Black or White Pixel flags
 '/ stores the location of the initial
 '/ seed from which fills expand from
 Private Model(,) As Integer
 Private xorigin As Integer
 Private yorigin As Integer
 Private output() As POINTAPI
 Private outputF() As PointF
 Private sclwidth As Integer
 Private sclheight As Integer
 Private mode As Integer
 Private InrangeOrFromback As Integer
 Private ColorComponent As Integer
 Private Const MaxAmountOfPoints As Integer = 90000
 Private clickcolor As clickcolortype
 Private abovecolor As clickcolortype
 Private scancolor As clickcolortype
 Private bitmp As Bitmap

 '*=============================================================
 '* This is called to begin the vertor boundery search and trace
 '*=============================================================
 Private Function spray(ByRef bit As Bitmap, ByVal x As Integer, ByVal y As Integer, ByRef tolerance As Integer, ByVal Colormodel As Integer, ByVal InrangeOrFrombackgr As Integer, ByVal ColorComponents As Integer, ByVal pixarg As Color) As Integer
  Dim pickx As Integer
  Dim picky As Integer
  Dim pvclr As Color
  Dim pvclrF As Color
  Dim inside As Integer
  Dim rtn As Integer
  Dim W As Integer
  Dim H As Integer

  ' The bitmap is kept in a field because comparison and comparpre read pixels from it after this
  ' call has set it.
  W = bit.Width
  H = bit.Height
  bitmp = bit
  '----------------------------

  rgbdelta = tolerance
  ' One tolerance value sets both the RGB and the HSL range. Which one applies depends on mode.
  hsldelta = tolerance

  rtn = -1
  mode = Colormodel
  InrangeOrFromback = InrangeOrFrombackgr
  ColorComponent = ColorComponents

  ' Only the default Color counts as empty. In that case the region is matched against the colour
  ' under the click.
  If pixarg.IsEmpty Then
   pixarg = bit.GetPixel(x, y)
  End If

  Reddelta(clickcolor, pixarg, Colormodel, ColorComponents)
  MinMaxDelta(clickcolor, rgbdelta, mode, ColorComponent)

  ' With mode 1, a click on a pixel that equals the given colour switches the matching to mode 0
  ' for this call.
  If InrangeOrFromback = 1 Then
   pvclr = bit.GetPixel(x, y)
   If pvclr = pixarg Then InrangeOrFromback = 0
  End If

  sclwidth = W
  sclheight = H
  ' The extra row and column let the traced points, which are shifted by +1, fit in the array.
  ' This covers a start at y = -1, which lands on row 0.
  ReDim Model(sclwidth + 1, sclheight + 1)
  ' startpoints always ends in one unfilled slot. Each candidate fills the last slot and then grows
  ' the array, so the loops below stop at UBound - 1.
  ReDim startpoints(0)

  xorigin = x
  yorigin = y
  pickx = x
  picky = y

  Dim i As Integer
  '----------------------------------------------------------------------------
  ' confirm that clicked pixel is inserted in array
  '----------------------------------------------------------------------------
  Do While picky >= 0
   ' This scans straight up from the click. It looks for a pixel that matches while the pixel
   ' above it does not, which is a point on the upper edge of the region.
   pvclrF = bit.GetPixel(pickx, picky)
   Reddelta(scancolor, pvclrF, mode, ColorComponent)
   If picky = 0 Then
    If compar(scancolor) = 1 Then
     ' When the region reaches the top row, the start point is placed on the row just above the
     ' image.
     startpoints(UBound(startpoints)).x = pickx
     startpoints(UBound(startpoints)).y = -1
     ReDim Preserve startpoints(UBound(startpoints) + 1)
    End If
   Else
    pvclrF = bit.GetPixel(pickx, picky - 1)
    Reddelta(abovecolor, pvclrF, mode, ColorComponent)
    If compar(scancolor) = 1 And compar(abovecolor) = 0 Then
     ' If the row above still matches one step to the side, the scan moves sideways and keeps
     ' climbing. This way a notch in the edge is not taken as the outline.
     If comparpre(pickx + 1, picky - 1) = 1 Then
      pickx = pickx + 1
     ElseIf comparpre(pickx - 1, picky - 1) = 1 Then
      pickx = pickx - 1
     Else
      ' The recorded start is the first non-matching pixel above the region.
      startpoints(UBound(startpoints)).x = pickx
      startpoints(UBound(startpoints)).y = picky - 1
      ReDim Preserve startpoints(UBound(startpoints) + 1)
     End If
    End If
   End If
   picky = picky - 1
  Loop
  inside = 0
  ' Candidates are tried nearest to the click first. The first traced outline that encloses the
  ' click wins.
  For i = 0 To UBound(startpoints) - 1
   inside = searchpath(startpoints(i).x, startpoints(i).y)
   If inside > 0 Then
    Exit For
   End If
  Next i

  If inside > 0 Then
   ' output has UBound + 1 points, so the value returned is the point count minus one.
   linelength = UBound(output)
   ReDim outlinepoints(linelength)
   Dim i2 As Integer
   For i2 = 0 To linelength
    outlinepoints(i2).X = output(i2).x
    outlinepoints(i2).Y = output(i2).y
   Next i2
   rtn = linelength
  Else
   rtn = -1
  End If
  Return rtn
 End Function

#Region "vector search and trace"
 '--------------------------------------------------------------------
 ' the search function is entered when a sufficient spray area and
 ' boundery is encountered. A loop is started here that
 ' looks for the next pixel around the outside of the spray area.
 ' All other cases are handled by: case 1 ...
 '--------------------------------------------------------------------
 Private Function searchpath(ByVal x As Integer, ByVal y As Integer) As Integer
  ' This traces the outline from a start point. It returns 1 if the closed outline encloses the
  ' click and 0 if not.
  Dim siz As Integer
  Dim direction As Short
  Dim xcordbacup As Integer
  Dim ycordbacup As Integer
  Dim inside As Integer

  ReDim output(0)
  ' Stored coordinates carry a +1 offset in both axes, so every point in output and outlinepoints is
  ' one right and one down from the traced pixel.
  output(0).x = x + 1
  output(0).y = y + 1
  ' The start is marked as well, so coming back to it closes the loop.
  Model(x + 1, y + 1) = -10

  ' Direction codes use image axes with y growing downward: 1 down-right, 2 down, 3 down-left, 4
  ' left, 5 up-left, 6 up, 7 up-right, 8 right. The trace starts heading right.
  direction = 8                  ' // define your direction
  siz = 0

  Do While True
   direction = CShort(analysis(direction, x, y))
   Select Case direction
    Case 1
     x = x + 1
     y = y + 1
    Case 2
     y = y + 1
    Case 3
     x = x - 1
     y = y + 1
    Case 4
     x = x - 1
    Case 5
     x = x - 1
     y = y - 1
    Case 6
     y = y - 1
    Case 7
     x = x + 1
     y = y - 1
    Case 8
     x = x + 1
   End Select

   '  Resize point array, save x/y as last array element
   ycordbacup = y + 1
   ' The new point is appended before the visited test. A closed outline therefore ends with a
   ' repeat of a vertex already in the list.
   xcordbacup = x + 1

   ReDim Preserve output(UBound(output) + 1)
   output(UBound(output)).x = xcordbacup
   output(UBound(output)).y = ycordbacup

   ' If next pixel (being tested) is in matched region
   If Model(xcordbacup, ycordbacup) = -10 Then
    ' Exit the loop, point array is
    ' complete
    Exit Do
   Else
    ' -10 marks a cell as already on this outline.
    Model(xcordbacup, ycordbacup) = -10
   End If
   siz = siz + 1
   ' The cap stops a trace that never closes. After 90001 steps the list is left as an open chain.
   If siz > MaxAmountOfPoints Then
    Exit Do
   End If
  Loop

  '-------------------------------------------------------------------
  ' Array output() contains x and y values that define the vertexes
  ' of the polygon that surround the selected area.
  '-------------------------------------------------------------------
  ReDim outputF(UBound(output))
  Dim i As Integer
  ' PointInPolygon works on PointF, so the integer points are copied across.
  For i = 0 To UBound(output)
   outputF(i).X = output(i).x
   outputF(i).Y = output(i).y
  Next i
  inside = PointInPolygon(outputF, xorigin, yorigin)
  '-------------------------------------------------------
  ' if point is outside polygon, detetete spary mark
  '-------------------------------------------------------
  If inside = 0 Then
   ' Clearing the marks keeps a rejected outline from stopping the trace of the next candidate too
   ' early.
   For i = 0 To UBound(output)
    Model(output(i).x, output(i).y) = 0
   Next i
  End If

  Return inside
 End Function

 ''' <summary>
 ''' This chooses the next step from the last direction by testing nearby pixels in a fixed priority
 ''' order. Each case ends with a fallback, so the result is always a code from 1 to 8.
 ''' </summary>
 Private Function analysis(ByVal Direction As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
  Dim rtn As Integer
  Dim DirectionTo As Integer
  Select Case Direction
   Case 1
    If comparison(x + 1, y + 1) = 0 Then
     If comparison(x + 1, y + 2) = 0 Then
      rtn = 1
      DirectionTo = 2
     ElseIf comparison(x, y + 2) = 1 Then
      rtn = 1
      DirectionTo = 2
     ElseIf comparison(x + 2, y + 1) = 0 Then
      rtn = 1
      DirectionTo = 1
     ElseIf comparison(x + 2, y + 2) = 1 Then
      rtn = 1
      DirectionTo = 1
     End If
    End If
    If rtn = 0 Then
     If comparison(x + 1, y) = 0 Then
      If comparison(x + 2, y) = 0 Then
       rtn = 1
       DirectionTo = 8
      ElseIf comparison(x + 2, y + 1) = 1 Then
       rtn = 1
       DirectionTo = 8
      ElseIf comparison(x + 1, y - 1) = 0 Then
       rtn = 1
       DirectionTo = 7
      ElseIf comparison(x + 2, y - 1) = 1 Then
       rtn = 1
       DirectionTo = 7
      End If
     End If
    End If
    If rtn = 0 Then
     rtn = 1
     DirectionTo = 6
    End If

   Case 2
    If comparison(x, y + 1) = 0 Then
     If comparison(x - 1, y + 1) = 0 Then
      rtn = 1
      DirectionTo = 4
     ElseIf comparison(x - 1, y) = 1 Then
      rtn = 1
      DirectionTo = 4
     ElseIf comparison(x, y + 2) = 0 Then
      rtn = 1
      DirectionTo = 3
     ElseIf comparison(x - 1, y + 2) = 1 Then
      rtn = 1
      DirectionTo = 3
     End If
    End If
    If rtn = 0 Then
     If comparison(x + 1, y + 1) = 0 Then
      If comparison(x + 1, y + 2) = 0 Then
       rtn = 1
       DirectionTo = 2
      ElseIf comparison(x, y + 2) = 1 Then
       rtn = 1
       DirectionTo = 2
      ElseIf comparison(x + 2, y + 1) = 0 Then
       rtn = 1
       DirectionTo = 1
      ElseIf comparison(x + 2, y + 2) = 1 Then
       rtn = 1
       DirectionTo = 1
      End If
     End If
    End If
    If rtn = 0 Then
     If comparison(x + 2, y) = 0 Then
      rtn = 1
      DirectionTo = 8
     ElseIf comparison(x + 2, y + 1) = 1 Then
      rtn = 1
      DirectionTo = 8
     Else
      rtn = 1
      DirectionTo = 7
     End If
    End If

   Case 3
    If comparison(x, y + 1) = 0 Then
     If comparison(x - 1, y + 1) = 0 Then
      rtn = 1
      DirectionTo = 4
     ElseIf comparison(x - 1, y) = 1 Then
      rtn = 1
      DirectionTo = 4
     ElseIf comparison(x, y + 2) = 0 Then
      rtn = 1
      DirectionTo = 3
     ElseIf comparison(x - 1, y + 2) = 1 Then
      rtn = 1
      DirectionTo = 3
     End If
    End If
    If rtn = 0 Then
     If comparison(x + 1, y + 1) = 0 Then
      If (comparison(x + 1, y + 2) = 0) Then
       rtn = 1
       DirectionTo = 2
      ElseIf comparison(x, y + 2) = 1 Then
       rtn = 1
       DirectionTo = 2
      ElseIf comparison(x + 2, y + 1) = 0 Then
       rtn = 1
       DirectionTo = 1
      ElseIf comparison(x + 2, y + 2) = 1 Then
       rtn = 1
       DirectionTo = 1
      End If
     End If
    End If
    If rtn = 0 Then
     rtn = 1
     DirectionTo = 8
    End If

   Case 4
    If comparison(x, y) = 0 Then
     If comparison(x, y - 1) = 0 Then
      rtn = 1
      DirectionTo = 6
     ElseIf comparison(x + 1, y - 1) = 1 Then
      rtn = 1
      DirectionTo = 6
     ElseIf comparison(x - 1, y) = 0 Then
      rtn = 1
      DirectionTo = 5
     ElseIf comparison(x - 1, y - 1) = 1 Then
      rtn = 1
      DirectionTo = 5
     End If
    End If
    If rtn = 0 Then
     If comparison(x, y + 1) = 0 Then
      If comparison(x - 1, y + 1) = 0 Then
       rtn = 1
       DirectionTo = 4
      ElseIf comparison(x - 1, y) = 1 Then
       rtn = 1
       DirectionTo = 4
      ElseIf comparison(x, y + 2) = 0 Then
       rtn = 1
       DirectionTo = 3
      ElseIf comparison(x - 1, y + 2) = 1 Then
       rtn = 1
       DirectionTo = 3
      End If
     End If
    End If
    If rtn = 0 Then
     If comparison(x + 1, y + 2) = 0 Then
      rtn = 1
      DirectionTo = 2
     ElseIf comparison(x, y + 2) = 1 Then
      rtn = 1
      DirectionTo = 2
     Else
      rtn = 1
      DirectionTo = 1
     End If
    End If

   Case 5
    If comparison(x, y) = 0 Then
     If comparison(x, y - 1) = 0 Then
      rtn = 1
      DirectionTo = 6
     ElseIf comparison(x + 1, y - 1) = 1 Then
      rtn = 1
      DirectionTo = 6
     ElseIf comparison(x - 1, y) = 0 Then
      rtn = 1
      DirectionTo = 5
     ElseIf comparison(x - 1, y - 1) = 1 Then
      rtn = 1
      DirectionTo = 5
     End If
    End If
    If rtn = 0 Then
     If comparison(x, y + 1) = 0 Then
      If comparison(x - 1, y + 1) = 0 Then
       rtn = 1
       DirectionTo = 4
      ElseIf comparison(x - 1, y) = 1 Then
       rtn = 1
       DirectionTo = 4
      ElseIf comparison(x, y + 2) = 0 Then
       rtn = 1
       DirectionTo = 3
      ElseIf comparison(x - 1, y + 2) = 1 Then
       rtn = 1
       DirectionTo = 3
      End If
     End If
    End If
    If rtn = 0 Then
     rtn = 1
     DirectionTo = 2
    End If

   Case 6
    If comparison(x + 1, y) = 0 Then
     If comparison(x + 2, y) = 0 Then
      rtn = 1
      DirectionTo = 8
     ElseIf comparison(x + 2, y + 1) = 1 Then
      rtn = 1
      DirectionTo = 8
     ElseIf comparison(x + 1, y - 1) = 0 Then
      rtn = 1
      DirectionTo = 7
     ElseIf comparison(x + 2, y - 1) = 1 Then
      rtn = 1
      DirectionTo = 7
     End If
    End If
    If rtn = 0 Then
     If comparison(x, y) = 0 Then
      If comparison(x, y - 1) = 0 Then
       rtn = 1
       DirectionTo = 6
      ElseIf comparison(x + 1, y - 1) = 1 Then
       rtn = 1
       DirectionTo = 6
      ElseIf comparison(x - 1, y) = 0 Then
       rtn = 1
       DirectionTo = 5
      ElseIf comparison(x - 1, y - 1) = 1 Then
       rtn = 1
       DirectionTo = 5
      End If
     End If
    End If
    If rtn = 0 Then
     If comparison(x - 1, y + 1) = 0 Then
      rtn = 1
      DirectionTo = 4
     ElseIf comparison(x - 1, y) = 1 Then
      rtn = 1
      DirectionTo = 4
     Else
      rtn = 1
      DirectionTo = 3
     End If
    End If

   Case 7
    If comparison(x + 1, y) = 0 Then
     If comparison(x + 2, y) = 0 Then
      rtn = 1
      DirectionTo = 8
     ElseIf comparison(x + 2, y + 1) = 1 Then
      rtn = 1
      DirectionTo = 8
     ElseIf comparison(x + 1, y - 1) = 0 Then
      rtn = 1
      DirectionTo = 7
     ElseIf comparison(x + 2, y - 1) = 1 Then
      rtn = 1
      DirectionTo = 7
     End If
    End If
    If rtn = 0 Then
     If comparison(x, y) = 0 Then
      If comparison(x, y - 1) = 0 Then
       rtn = 1
       DirectionTo = 6
      ElseIf comparison(x + 1, y - 1) = 1 Then
       rtn = 1
       DirectionTo = 6
      ElseIf comparison(x - 1, y) = 0 Then
       rtn = 1
       DirectionTo = 5
      ElseIf comparison(x - 1, y - 1) = 1 Then
       rtn = 1
       DirectionTo = 5
      End If
     End If
    End If
    If rtn = 0 Then
     DirectionTo = 4
    End If

   Case 8
    If comparison(x + 1, y + 1) = 0 Then
     If comparison(x + 1, y + 2) = 0 Then
      rtn = 1
      DirectionTo = 2
     ElseIf comparison(x, y + 2) = 1 Then
      rtn = 1
      DirectionTo = 2
     ElseIf comparison(x + 2, y + 1) = 0 Then
      rtn = 1
      DirectionTo = 1
     ElseIf comparison(x + 2, y + 2) = 1 Then
      rtn = 1
      DirectionTo = 1
     End If
    End If
    If rtn = 0 Then
     If comparison(x + 1, y) = 0 Then
      If comparison(x + 2, y) = 0 Then
       rtn = 1
       DirectionTo = 8
      ElseIf comparison(x + 2, y + 1) = 1 Then
       rtn = 1
       DirectionTo = 8
      ElseIf comparison(x + 1, y - 1) = 0 Then
       rtn = 1
       DirectionTo = 7
      ElseIf comparison(x + 2, y - 1) = 1 Then
       rtn = 1
       DirectionTo = 7
      End If
     End If
    End If
    If rtn = 0 Then
     If comparison(x, y - 1) = 0 Then
      rtn = 1
      DirectionTo = 6
     ElseIf comparison(x + 1, y - 1) = 1 Then
      rtn = 1
      DirectionTo = 6
     Else
      rtn = 1
      DirectionTo = 5
     End If
    End If

  End Select
  Return DirectionTo
 End Function

 ''' <summary>
 ''' A pixel outside the bitmap always counts as not matching. This lets the trace run along the
 ''' image border.
 ''' </summary>
 Private Function comparison(ByVal x As Integer, ByVal y As Integer) As Integer
  Dim rtn As Integer
  Dim pixelcolor As clickcolortype

  If x >= sclwidth Or y >= sclheight Or x < 0 Or y < 0 Then
   rtn = 0
  Else
   Dim pvclrF As Color
   pvclrF = bitmp.GetPixel(x, y)
   Reddelta(pixelcolor, pvclrF, mode, ColorComponent)
   rtn = compar(pixelcolor)
  End If
  Return rtn
 End Function

#End Region

#Region "Color range testing integers"
 ' /'
 ' Name: compar
 ' Usage: Private Function compar(argum As clickcolortype) As Integer;
 ' Function: Return 1 if the current pixel is in range or 0 if it is not.
 '/
 Private Function compar(ByRef argum As clickcolortype) As Integer
  ' Callers test the result for 1 and 0.
  Return comparDelta(mode, ColorComponent, InrangeOrFromback, argum, clickcolor)
 End Function

#End Region

#Region "vector comparisons"
 '=====================================================
 ' used to prevent second click from expanding
 '=====================================================
 Private Function comparpre(ByVal x As Integer, ByVal y As Integer) As Integer
  ' The y value is not range checked here. The only caller passes picky - 1, which is at least 0
  ' in that branch.
  Dim rtn As Integer
  Dim pvclrF As Color
  Dim pixelcolor As clickcolortype

  rtn = 0
  ' An x outside the bitmap returns 0, the same as a non-matching pixel.
  If x >= sclwidth Or x < 0 Then
   Return rtn
  End If

  pvclrF = bitmp.GetPixel(x, y)
  Reddelta(pixelcolor, pvclrF, mode, ColorComponent)
  rtn = compar(pixelcolor)

  Return rtn
 End Function
#End Region

#Region "High Level Interface"
 '*------------------------------------------------------------------------------------
 ' Name: areaselection
 ' Usage: Public Function areaselection(ByRef bit As Bitmap, x As Integer, y As Integer, tolerance As Integer, colorMode As Integer, inrangorbackcol As Integer, colorcomp As Integer, BackColor As Color) As Integer
 '-----------------------------------------------------------------------------------*
 Public Function areaselection(ByRef bit As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal tolerance As Integer, ByVal colorMode As Integer, ByVal inrangorbackcol As Integer, ByVal colorcomp As Integer, ByVal BackColor As Color) As Integer
  Dim rtn As Integer
  Dim idx As Integer

  rtn = -1
  idx = spray(bit, x, y, tolerance, colorMode, inrangorbackcol, colorcomp, BackColor)

  ' A result of 0 or less becomes -1. Any positive value is the highest index in outlinepoints.
  If idx > 0 Then
   rtn = idx
  End If

  Return rtn
 End Function
#End Region

#Region "output routines"

 ''' <summary>
 ''' This sums the signed angles seen from the point to each edge. The total is about ±2π when the
 ''' point is inside and about 0 when it is outside.
 ''' </summary>
 Private Function PointInPolygon(ByRef points() As PointF, ByVal X As Single, ByVal Y As Single) As Integer
  Dim A As Integer
  Dim i As Integer
  Dim total_angle As Single

  ' Start with the angle from the last point to the first.
  A = points.Length - 1
  ' The edge from the last point back to the first closes the polygon.
  total_angle = GetAngle(points(A).X, points(A).Y, X, Y, points(0).X, points(0).Y)

  ' Add the angles from the point
  ' to each other pair of points.
  For i = 0 To A - 1
   total_angle = total_angle + GetAngle(points(i).X, points(i).Y, X, Y, points(i + 1).X, points(i + 1).Y)
  Next i

  ' The total angle should be 2 * PI or -2 * PI if
  ' the point is in the polygon and close to zero
  ' if the point is outside the polygon.
  If Math.Abs(total_angle) > Math.PI / 8 Then
   ' A click on the outline itself gives at least π/4 (a 45 degree corner) and counts as inside;
   ' the rounding of thousands of Single angles around an outline that misses the click stays far
   ' below π/8.
   Return 1
  Else
   Return 0
  End If
 End Function

 ''' <summary>
 ''' This gives the signed angle ABC at vertex B, in the range -π to π. For example, A = (1,0), B =
 ''' (0,0), C = (0,1) gives a dot product of 0 and a cross product of 1, so the angle is π/2.
 ''' </summary>
 Public Function GetAngle(ByVal Ax As Single, ByVal Ay As Single, ByVal Bx As Single, ByVal By As Single, ByVal Cx As Single, ByVal Cy As Single) As Single
  ' Get the dot product.
  Dim dot_product As Single
  dot_product = DotProduct(Ax, Ay, Bx, By, Cx, Cy)

  ' Get the cross product.
  Dim cross_product As Single
  cross_product = CrossProductLength(Ax, Ay, Bx, By, Cx, Cy)

  ' Calculate the angle.
  Return CSng(Math.Atan2(cross_product, dot_product))
 End Function

 ''' <summary>
 ''' This is the dot product of vectors BA and BC.
 ''' </summary>
 Private Function DotProduct(ByVal Ax As Single, ByVal Ay As Single, ByVal Bx As Single, ByVal By As Single, ByVal Cx As Single, ByVal Cy As Single) As Single
  ' Get the vectors' coordinates.
  Dim BAx As Single = Ax - Bx
  Dim BAy As Single = Ay - By
  Dim BCx As Single = Cx - Bx
  Dim BCy As Single = Cy - By

  ' Calculate the dot product.
  Return (BAx * BCx + BAy * BCy)
 End Function

 ''' <summary>
 ''' This is the z component of BA × BC. Its sign gives the turning direction.
 ''' </summary>
 Public Function CrossProductLength(ByVal Ax As Single, ByVal Ay As Single, ByVal Bx As Single, ByVal By As Single, ByVal Cx As Single, ByVal Cy As Single) As Single
  ' Get the vectors' coordinates.
  Dim BAx As Single = Ax - Bx
  Dim BAy As Single = Ay - By
  Dim BCx As Single = Cx - Bx
  Dim BCy As Single = Cy - By

  ' Calculate the Z coordinate of the cross product.
  Return (BAx * BCy - BAy * BCx)
 End Function
#End Region

End Module
