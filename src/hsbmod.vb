' Converts 8-bit RGB triplets into a range of other colour spaces and measures the difference
' between two colours. Every converter returns its three components in the HSB structure, which
' serves as a plain triple whose field names fit only the hue-based spaces. The CIE conversions
' run as a chain: RGBtoXYZ linearises and projects RGB, XYZtoLAB, XYZtoHunterLAB, XYZtoLUV and
' XYZtoYxy start from its output, and LABtoCH starts from Lab, while the wrappers at the end
' compose these steps. DeltaOfColors feeds two RGB colours through RGBtoLAB into ColorDelta, which
' picks a colour-difference formula by a numeric mode. The rest of the file holds the
' application's resource lookup and settings accessors.
Option Explicit On

Module hsbmod
    ''' <summary>
    ''' Cube-root exponent used by XYZtoLAB and XYZtoLUV for ratios above the 0.008856 threshold.
    ''' </summary>
    Const c1n3 As Double = 1.0 / 3.0
    ''' <summary>
    ''' Offset in the straight-line branch (7.787·t + 16/116) that replaces the cube root for very
    ''' small ratios; after the later 116·f − 16 step a ratio of zero gives exactly 0.
    ''' </summary>
    Const c16n116 As Double = 16.0 / 116.0
    Const k360to255 As Double = 0.7083333333                      'convert 360 degree to 255 degree
    ''' <summary>
    ''' Scale between 8-bit channel values and the 0–1 range: the converters divide by it on input,
    ''' and RGBtoCMYK multiplies by it to return 0–255 ink values.
    ''' </summary>
    Const ksltorgb As Double = 255.0                              'convert 0...1 to 0...255
    ''' <summary>
    ''' Carrier for any three colour components, not only hue, saturation and brightness; each
    ''' converter puts its components into Hue, Saturation and Brightness in order, e.g. L, a, b for
    ''' XYZtoLAB and Y, U, V for RGBtoYUV.
    ''' </summary>
    Public Structure HSB
        Dim Hue As Double
        Dim Saturation As Double
        Dim Brightness As Double
    End Structure

    ''' <summary>
    ''' Delegates to System.Drawing.Color, so hue is in degrees from 0 up to 360 and saturation and
    ''' brightness are 0–1, with GetBrightness giving HSL lightness; Color.FromArgb throws
    ''' ArgumentException for a channel outside 0–255, whereas RGBtoHSL does no range check.
    ''' </summary>
    Public Function RGBtoHSL1(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As HSB
        Dim hsb As HSB, c As Color
        c = Color.FromArgb(red, green, blue)
        hsb.Hue = c.GetHue()
        hsb.Saturation = c.GetSaturation
        hsb.Brightness = c.GetBrightness
        RGBtoHSL1 = hsb
    End Function

    Public Function RGBtoHSL(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As HSB
        'RGBtoHSL - Converts RGB(red, green, blue) triplets into
        '           HSL (Hue, Saturation, Lightness) triplets.  Conversion
        '           formula from "Computer Graphics - Principles and
        '           Practice" by James D. Foley, et al., p. 615.
        Dim hue As Double = 0.0
        Dim saturation As Double = 0.0
        Dim lightness As Double = 0.0
        Dim hsb As HSB
        Dim maxcomponent As Double, mincomponent As Double
        Dim r As Double, g As Double, b As Double

        ' Channels are brought into 0–1 so lightness and saturation come out in that range; hue
        ' still ends in degrees.
        r = red / ksltorgb
        g = green / ksltorgb
        b = blue / ksltorgb

        maxcomponent = Math.Max(r, Math.Max(g, b))
        mincomponent = Math.Min(r, Math.Min(g, b))

        ' The grey case must come first because max − min would otherwise be a zero divisor, and
        ' the red-maximum case is split by g versus b so hue stays non-negative, e.g. (255, 0,
        ' 128) gives 60·(0 − 0.502)/1 + 360 ≈ 330.
        If maxcomponent = mincomponent Then
            hue = 0
        ElseIf maxcomponent = r And g >= b Then
            hue = 60.0 * (g - b) / (maxcomponent - mincomponent)
        ElseIf maxcomponent = r And g < b Then
            hue = 60.0 * (g - b) / (maxcomponent - mincomponent) + 360.0
        ElseIf maxcomponent = g Then
            hue = 60.0 * (b - r) / (maxcomponent - mincomponent) + 120.0
        ElseIf maxcomponent = b Then
            hue = 60.0 * (r - g) / (maxcomponent - mincomponent) + 240.0
        End If

        ' Lightness is the midpoint of the extreme channels; pure red (255, 0, 0) gives (1 + 0)/2
        ' = 0.5, then through the first saturation branch S = 1/1 = 1, with hue 0.
        lightness = (maxcomponent + mincomponent) / 2

        ' Lightness 0 needs every channel at 0, so the grey test already covers it; the other two
        ' branches use the separate HSL formulas below and above half lightness so S stays within
        ' 0–1.
        If lightness = 0 Or maxcomponent = mincomponent Then
            saturation = 0.0
        ElseIf 0 < lightness And lightness <= 0.5 Then
            saturation = (maxcomponent - mincomponent) / (maxcomponent + mincomponent)
        ElseIf lightness > 0.5 Then
            saturation = (maxcomponent - mincomponent) / (2 - (maxcomponent + mincomponent))
        End If
        ' Lightness goes into the Brightness field, so callers read HSL lightness there, not HSV
        ' value.
        hsb.Hue = hue
        hsb.Saturation = saturation
        hsb.Brightness = lightness

        RGBtoHSL = hsb
    End Function

    Public Function RGBtoHSB(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As HSB
        'RGBtoHSV - Like RGBtoHSL, but V is defined as the maximum of
        '           R, G, and B.  This function gives more intuitive
        '           results when producing intensity maps, etc.

        Dim hue As Double = 0.0
        Dim saturation As Double = 0.0
        Dim value As Double = 0.0
        Dim hsb As HSB
        Dim maxcomponent As Double, mincomponent As Double
        Dim r As Double, g As Double, b As Double

        ' Same normalisation and hue formula as RGBtoHSL; only saturation and the third component
        ' differ.
        r = red / ksltorgb
        g = green / ksltorgb
        b = blue / ksltorgb

        maxcomponent = Math.Max(r, Math.Max(g, b))
        mincomponent = Math.Min(r, Math.Min(g, b))

        ' A grey input always lands in this first branch, because with equal channels the maximum
        ' equals r and g ≥ b holds, so this zero-range check keeps every later branch from
        ' dividing by zero.
        If maxcomponent = r And g >= b Then
            If maxcomponent - mincomponent = 0 Then
                hue = 0
            Else
                hue = 60.0 * (g - b) / (maxcomponent - mincomponent)
            End If
        ElseIf maxcomponent = r And g < b Then
            hue = 60.0 * (g - b) / (maxcomponent - mincomponent) + 360.0
        ElseIf maxcomponent = g Then
            hue = 60.0 * (b - r) / (maxcomponent - mincomponent) + 120.0
        ElseIf maxcomponent = b Then
            hue = 60.0 * (r - g) / (maxcomponent - mincomponent) + 240.0
        End If

        ' Saturation is the range relative to the maximum, with black (max 0) forced to 0 to avoid
        ' dividing by zero; e.g. (255, 128, 0) gives S = 1 − 0/1 = 1, V = 1 and hue 60·0.502 ≈
        ' 30.1.
        If maxcomponent = 0 Then
            saturation = 0.0
        Else
            saturation = 1.0 - (mincomponent / maxcomponent)
        End If

        ' Value is the largest normalised channel, so any colour with a channel at 255 has
        ' brightness 1 whatever the others are.
        value = maxcomponent

        hsb.Hue = hue
        hsb.Saturation = saturation
        hsb.Brightness = value
        RGBtoHSB = hsb
    End Function

    ''' <summary>
    ''' Works on raw 0–255 channels, so Y is 0–255 while U and V are signed; each chroma row's
    ''' coefficients sum to zero, so any grey (r = g = b) gives U = V = 0.
    ''' </summary>
    Public Function RGBtoYUV(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As HSB
        Dim hsb As HSB
        hsb.Hue = 0.299 * red + 0.587 * green + 0.114 * blue                              'Y
        hsb.Saturation = -0.14713769751693 * red - 0.28886230248307 * green + 0.436 * blue  'U
        hsb.Brightness = 0.615 * red - 0.5149857346647646 * green - 0.10001426533523537 * blue         'V
        RGBtoYUV = hsb
    End Function

    Public Function RGBtoCMYK(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As HSB
        Dim hsb As HSB
        ' Each ink starts as the complement of its channel in 0–1, e.g. red (255, 0, 0) gives c =
        ' 0, m = 1, y = 1.
        Dim c As Double = (255 - red) / ksltorgb
        Dim m As Double = (255 - green) / ksltorgb
        Dim y As Double = (255 - blue) / ksltorgb
        Dim min As Double
        Dim k As Double
        min = Math.Min(c, Math.Min(m, y))

        ' Black gives c = m = y = 1, which would make the divisor 1 − min zero, so all zeros are
        ' returned directly.
        If min = 1.0 Then
            hsb.Hue = 0
            hsb.Saturation = 0
            hsb.Brightness = 0
        Else
            ' k is the non-black part 1 − min; subtracting the shared minimum and dividing by k
            ' rescales each ink, and the result is multiplied back to 0–255, so red gives 0, 255,
            ' 255. Only the three coloured inks are returned; the black amount is not stored.
            k = 1.0 - min
            hsb.Hue = ksltorgb * ((c - min) / k)
            hsb.Saturation = ksltorgb * ((m - min) / k)
            hsb.Brightness = ksltorgb * ((y - min) / k)
        End If

        RGBtoCMYK = hsb
    End Function

    Public Function RGBtoXYZ(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As HSB
        Dim hsb As HSB
        ' Normalises to 0–1 before the sRGB transfer curve, which is defined on that range.
        Dim r As Double = red / ksltorgb
        Dim g As Double = green / ksltorgb
        Dim b As Double = blue / ksltorgb

        ' Undoes sRGB gamma: above 0.04045 the power curve applies, at or below it the linear
        ' segment; each channel is treated the same way and independently.
        If r > 0.04045 Then
            r = ((r + 0.055) / 1.055) ^ 2.4
        Else
            r = r / 12.92
        End If

        If g > 0.04045 Then
            g = ((g + 0.055) / 1.055) ^ 2.4
        Else
            g = g / 12.92
        End If

        If b > 0.04045 Then
            b = ((b + 0.055) / 1.055) ^ 2.4
        Else
            b = b / 12.92
        End If

        ' Scaling by 100 puts Y for white at 100, the scale the XYZ converters divide by; (255,
        ' 255, 255) gives X ≈ 95.05, Y = 100, Z ≈ 108.9.
        r = r * 100
        g = g * 100
        b = b * 100
        ' Results go out as Hue = X, Saturation = Y, Brightness = Z.
        hsb.Hue = r * 0.4124 + g * 0.3576 + b * 0.1805
        hsb.Saturation = r * 0.2126 + g * 0.7152 + b * 0.0722
        hsb.Brightness = r * 0.0193 + g * 0.1192 + b * 0.9505
        RGBtoXYZ = hsb
    End Function
    ''' <summary>
    ''' Despite the parameter names, takes X, Y, Z from RGBtoXYZ and returns L, a, b in Hue,
    ''' Saturation, Brightness; the divisors are close to what RGBtoXYZ gives for white, so white
    ''' maps to ratios near 1.
    ''' </summary>
    Public Function XYZtoLAB(ByVal red As Double, ByVal green As Double, ByVal blue As Double) As HSB
        Dim hsb As HSB
        Dim x As Double = red / 95.047
        Dim y As Double = green / 100.0
        Dim z As Double = blue / 108.883

        ' Each ratio passes through the same piecewise function: cube root above 0.008856,
        ' straight line at or below it, which avoids the steep cube root near zero.
        If x > 0.008856 Then
            x = x ^ c1n3
        Else
            x = (7.787 * x) + c16n116
        End If

        If y > 0.008856 Then
            y = y ^ c1n3
        Else
            y = (7.787 * y) + c16n116
        End If

        If z > 0.008856 Then
            z = z ^ c1n3
        Else
            z = (7.787 * z) + c16n116
        End If

        ' L depends only on Y; white gives f ≈ 1 for all three so L = 100 and a, b near 0, while
        ' black gives f = 16/116 for all three, so L = 0 and a = b = 0.
        hsb.Hue = (116 * y) - 16
        hsb.Saturation = 500 * (x - y)
        hsb.Brightness = 200 * (y - z)

        XYZtoLAB = hsb
    End Function

    ''' <summary>
    ''' Takes L, a, b in the red, green, blue parameters and returns L unchanged, chroma √(a² + b²)
    ''' and hue angle in degrees, in that order.
    ''' </summary>
    Public Function LABtoCH(ByVal red As Double, ByVal green As Double, ByVal blue As Double) As HSB
        Dim hsb As HSB
        Dim hue As Double

        ' Neutral colour: hue is set to 0 here, which the conversion below turns into 360.
        If green = 0 And blue = 0 Then
            hue = 0
        Else
            ' A zero a with non-zero b is nudged to a tiny positive value so the division gives a
            ' huge ratio and Atan approaches ±90°; the nudged value also feeds chroma, where the
            ' change is negligible.
            If green = 0 Then green = 0.00000000001

            ' Atan alone returns only −90° to 90°; for negative a, subtracting π moves the angle
            ' into the left half-plane, e.g. a = −1, b = 1 gives −π/4 − π = −5π/4.
            If green < 0 Then
                hue = Math.Atan(blue / green) - Math.PI
            Else
                hue = Math.Atan(blue / green)
            End If
        End If

        ' Negative radians map to 360 minus their size in degrees: −5π/4 becomes 360 − 225 = 135
        ' and a = 1, b = −1 (−π/4) becomes 315; an angle of exactly 0 also takes this branch and
        ' comes out as 360.
        If hue > 0 Then
            hue = hue / Math.PI * 180
        Else
            hue = 360 - (Math.Abs(hue) / Math.PI * 180)
        End If

        hsb.Hue = red
        hsb.Saturation = Math.Sqrt(green * green + blue * blue)
        hsb.Brightness = hue

        LABtoCH = hsb
    End Function

    ''' <summary>
    ''' Hunter Lab from X, Y, Z; a Y at or below 0 is replaced by 0.02 so the square root used as a
    ''' divisor never becomes zero.
    ''' </summary>
    Public Function XYZtoHunterLAB(ByVal X As Double, ByVal Y As Double, ByVal Z As Double) As HSB
        Dim hsb As HSB
        Dim m_L As Double

        If Y <= 0 Then Y = 0.02
        m_L = Math.Sqrt(Y)
        ' L is 10·√Y, so Y = 100 gives 100; a and b are differences of scaled X, Y and Z divided
        ' by that root.
        hsb.Hue = 10 * m_L
        hsb.Saturation = 17.5 * ((1.02 * X - Y) / m_L)
        hsb.Brightness = 7 * ((Y - 0.847 * Z) / m_L)

        XYZtoHunterLAB = hsb
    End Function

    ''' <summary>
    ''' Returns L, u and v in Hue, Saturation, Brightness.
    ''' </summary>
    Public Function XYZtoLUV(ByVal X As Double, ByVal Y As Double, ByVal Z As Double) As HSB
        Dim hsb As HSB
        Dim notL As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim L As Double

        ' Shared denominator of the u′ and v′ chromaticities; a black input makes it 0, and the
        ' fallback 0.11 keeps the division defined while X and Y of 0 still give u′ = v′ = 0.
        notL = X + 15 * Y + 3 * Z
        If notL <= 0 Then notL = 0.11

        x2 = 4 * X / notL
        y2 = 9 * Y / notL
        ' Lightness uses the same piecewise function and Y scale as XYZtoLAB, so both give the
        ' same L for one input; black gives L = 0, which zeroes u and v since both are multiplied
        ' by L.
        L = Y / 100.0
        If L > 0.008856 Then
            L = L ^ c1n3
        Else
            L = (7.787 * L) + c16n116
        End If

        hsb.Hue = (116 * L) - 16
        ' u and v are 13·L times the offset of u′ and v′ from fixed constants; they read L back
        ' from Hue, so the L line must run first.
        hsb.Saturation = 13 * hsb.Hue * (x2 - 0.19783982482140777)
        hsb.Brightness = 13 * hsb.Hue * (y2 - 0.46833630293240974)

        XYZtoLUV = hsb
    End Function

    ''' <summary>
    ''' Returns luminance Y in Hue and chromaticity x and y in Saturation and Brightness; a sum of
    ''' zero or less, such as black, returns the fixed triple in the first branch instead of
    ''' dividing by zero.
    ''' </summary>
    Public Function XYZtoYxy(ByVal X As Double, ByVal Y As Double, ByVal Z As Double) As HSB
        Dim hsb As HSB

        If (X + Y + Z) <= 0 Then
            hsb.Hue = 0.002
            hsb.Saturation = 0.15
            hsb.Brightness = 0.06
        Else
            hsb.Hue = Y
            hsb.Saturation = X / (X + Y + Z)
            hsb.Brightness = Y / (X + Y + Z)
        End If

        XYZtoYxy = hsb
    End Function

    ''' <summary>
    ''' Same Y as RGBtoYUV on raw 0–255 channels; the Cb and Cr rows sum to zero and get 128 added,
    ''' so any grey gives Cb = Cr = 128.
    ''' </summary>
    Public Function RGBtoYCbCr(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As HSB
        Dim hsb As HSB
        hsb.Hue = 0.299 * red + 0.587 * green + 0.114 * blue                  'Y
        hsb.Saturation = -0.169 * red - 0.331 * green + 0.5 * blue + 128    'Cb
        hsb.Brightness = 0.5 * red - 0.419 * green - 0.081 * blue + 128     'Cr
        RGBtoYCbCr = hsb
    End Function

    ''' <summary>
    ''' Same matrix as RGBtoYCbCr without the 128 offset, so Pb and Pr are signed and 0 for grey.
    ''' </summary>
    Public Function RGBtoYPbPr(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As HSB
        Dim hsb As HSB
        hsb.Hue = 0.299 * red + 0.587 * green + 0.114 * blue                  'Y
        hsb.Saturation = -0.169 * red - 0.331 * green + 0.5 * blue         'Pb
        hsb.Brightness = 0.5 * red - 0.419 * green - 0.081 * blue          'Pr
        RGBtoYPbPr = hsb
    End Function

    ''' <summary>
    ''' Converts both colours to CIE Lab through RGBtoLAB and hands L, a, b of each to ColorDelta
    ''' with the chosen mode.
    ''' </summary>
    Public Function DeltaOfColors(ByVal mode As Integer, ByVal r1 As Integer, ByVal g1 As Integer, ByVal b1 As Integer, ByVal r2 As Integer, ByVal g2 As Integer, ByVal b2 As Integer) As Double
        Dim hsb1 As HSB = RGBtoLAB(r1, g1, b1)
        Dim hsb2 As HSB = RGBtoLAB(r2, g2, b2)
        Dim result As Double = ColorDelta(mode, hsb1.Hue, hsb1.Saturation, hsb1.Brightness, hsb2.Hue, hsb2.Saturation, hsb2.Brightness)
        DeltaOfColors = result
    End Function

    ''' <summary>
    ''' Every mode reads the same six Lab inputs and writes Result; a mode with no Case leaves
    ''' Result at its default 0. Locals are reused for different quantities between modes (db is
    ''' mean hue in mode 0 but a b difference in mode 1), so check the mode before reusing one.
    ''' </summary>
    Public Function ColorDelta(ByVal mode As Integer, ByVal L1 As Double, ByVal a1 As Double, ByVal b1 As Double, ByVal L2 As Double, ByVal a2 As Double, ByVal b2 As Double) As Double
        Dim powerOfC1 As Double
        Dim powerOfC2 As Double
        Dim powerOfC3 As Double
        Dim powerOfC4 As Double
        Dim C1 As Double
        Dim C2 As Double
        Dim C3 As Double
        Dim C4 As Double
        Dim aC1 As Double
        Dim mC As Double
        Dim mC7 As Double
        Dim K As Double
        Dim dv As Double
        Dim da As Double
        Dim db As Double
        Dim dL As Double
        Dim dC As Double
        Dim dH As Double
        Dim dLSq As Double
        Dim daSq As Double
        Dim dbSq As Double
        Dim dCSq As Double
        Dim h1 As Double
        Dim h2 As Double
        Dim h12 As Double
        Dim dh1 As Double
        Dim T As Double
        Dim SL As Double
        Dim SC As Double
        Dim SH As Double
        Dim RT As Double
        Dim dTheta As Double
        Dim Result As Double
        Dim kL As Double = 1
        Dim kC As Double = 1
        Dim kH As Double = 1
        Dim k1 As Double
        Dim k2 As Double
        Dim cmcF As Double

        '--------------------------------------------
        'mode  0: CIE-DE2000    / for professional clinical diagnosis
        'mode  1: CIE-DE1994N   / for industrial color difference evaluation
        'mode  2: CIE-DE1976    / for initial application
        'mode  3: CMC           / for industrial evaluation of the textile
        'mode  4: Perceptual deviation
        'mode  5: Index distance
        'mode  6: Rotate to CIE-DE1994N
        'mode  7: Rotate to CIE-DE2000
        'mode 15: CIE-DE1994
        'mode 46: CMC (l=1,c=1 acceptability)
        '--------------------------------------------

        Select Case mode

            Case 0        'CIE-DE2000
                ' K is 25⁷; aC1 stretches a so that low mean chroma gets more weight on a, tending
                ' to 0.5 as mean chroma nears 0 and to 0 as it grows.
                K = Math.Pow(25, 7)
                powerOfC1 = a1 * a1
                powerOfC2 = b1 * b1
                powerOfC3 = a2 * a2
                powerOfC4 = b2 * b2

                C1 = Math.Sqrt(powerOfC1 + powerOfC2)
                C2 = Math.Sqrt(powerOfC3 + powerOfC4)

                mC = (C1 + C2) / 2
                mC7 = Math.Pow(mC, 7)

                aC1 = 0.5 * (1 - Math.Sqrt(mC7 / (mC7 + K)))

                ' Chroma and hue are recomputed from the stretched a′ with b kept; C1 and C2 are
                ' overwritten here, so the mean chroma must be taken before this point.
                C3 = (1 + aC1) * a1
                C1 = Math.Sqrt(C3 * C3 + powerOfC2)
                h1 = CieLab2Hue(C3, b1)

                C3 = (1 + aC1) * a2
                C2 = Math.Sqrt(C3 * C3 + powerOfC4)
                h2 = CieLab2Hue(C3, b2)

                dL = L2 - L1
                dC = C2 - C1

                ' With either chroma at zero the hue difference is set to 0; otherwise it is
                ' wrapped into −180 to 180, rounding to 12 places first so 180 plus float noise is
                ' not wrapped, e.g. h1 = 350, h2 = 10 gives −340, wrapped to 20.
                If C1 * C2 = 0 Then
                    dh1 = 0
                Else
                    dH = h2 - h1
                    C3 = Math.Round(dH, 12)
                    If Math.Abs(C3) <= 180 Then
                        dh1 = dH
                    ElseIf C3 > 180 Then
                        dh1 = dH - 360
                    Else
                        dh1 = dH + 360
                    End If
                End If
                ' Turns the angle difference into a hue distance 2·√(C1·C2)·sin(Δh/2), e.g. C1 =
                ' C2 = 10 and Δh = 20 gives 20·sin 10° ≈ 3.47.
                dh1 = 2 * Math.Sqrt(C1 * C2) * Math.Sin(deg2rad(dh1 / 2.0))

                ' dv and da are reused here for mean lightness and mean chroma, not differences.
                dv = (L1 + L2) / 2.0
                da = (C1 + C2) / 2.0

                ' Mean hue: when hues are more than 180 apart, 360 is added or subtracted so the
                ' average lies on the short arc; h1 = 350, h2 = 10 sum to 360, so 360 is
                ' subtracted and the mean is 0. With a zero chroma the sum is used unhalved.
                C3 = h1 + h2
                If C1 * C2 = 0 Then
                    db = C3
                Else
                    C4 = Math.Abs(Math.Round(h1 - h2, 12))
                    If C4 > 180 Then
                        If C3 < 360 Then     'sum < 360
                            db = C3 + 360
                        Else               'sum >= 360
                            db = C3 - 360
                        End If
                    Else
                        db = C3
                    End If
                    db = db / 2
                End If

                ' T weights the hue term by mean hue; dTheta peaks at 30° when the mean hue is 275
                ' and fades with a width of 25°.
                T = 1 - 0.17 * Math.Cos(deg2rad(db - 30)) + 0.24 * Math.Cos(deg2rad(2 * db)) + 0.32 * Math.Cos(deg2rad(3 * db + 6)) - 0.2 * Math.Cos(deg2rad(4 * db - 63))

                C3 = db - 275
                C3 = C3 / 25.0
                dTheta = 30 * Math.Exp(-C3 * C3)

                C3 = Math.Pow(da, 7)
                ' RT first holds the chroma factor 2·√(C̄⁷/(C̄⁷ + 25⁷)) and is later multiplied by
                ' −sin(2·dTheta), so the two RT lines must stay in this order.
                RT = 2 * Math.Sqrt(C3 / (C3 + K))

                C3 = dv - 50
                ' SL, SC and SH weight lightness, chroma and hue; SL is 1 at mean lightness 50 and
                ' grows away from it.
                SL = 1 + 0.015 * (C3 * C3) / Math.Sqrt(20 + C3 * C3)
                SC = 1 + 0.045 * da
                SH = 1 + 0.015 * da * T
                RT = -Math.Sin(deg2rad(2 * dTheta)) * RT

                ' kL, kC and kH are fixed at 1, so these divisions apply only the weights; the
                ' last term mixes the chroma and hue differences.
                dL = dL / (kL * SL)
                dC = dC / (kC * SC)
                dh1 = dh1 / (kH * SH)
                Result = Math.Sqrt(dL * dL + dC * dC + dh1 * dh1 + RT * dC * dh1)

            Case 1        'CIE-DE1994N

                powerOfC1 = a1 * a1
                powerOfC2 = b1 * b1
                powerOfC3 = a2 * a2
                powerOfC4 = b2 * b2

                dL = L1 - L2 : dLSq = dL * dL
                da = a1 - a2 : daSq = da * da
                db = b1 - b2 : dbSq = db * db
                dv = Math.Sqrt(dLSq + daSq + dbSq)

                C1 = Math.Sqrt(powerOfC1 + powerOfC2)
                C2 = Math.Sqrt(powerOfC3 + powerOfC4)

                dC = C1 - C2 : dCSq = dC * dC
                ' The hue difference is what remains of the a–b distance after the chroma
                ' difference, clamped to 0 when rounding makes it negative; a, b of (0, 10)
                ' against (10, 0) give 200 − 0, so ΔH = √200 ≈ 14.1.
                If daSq + dbSq > dCSq Then
                    dH = Math.Sqrt(daSq + dbSq - dCSq)
                Else
                    dH = 0
                End If

                ' Lightness is not weighted, and SC and SH use only C1, so the first colour is the
                ' reference and swapping colours can change the value; mode 6 gives the swapped
                ' reading.
                k1 = 0.045
                k2 = 0.015
                SC = 1 + (k1 * C1)
                SH = 1 + (k2 * C1)
                dC = dC / SC
                dH = dH / SH
                Result = Math.Sqrt(dLSq + dC * dC + dH * dH)

            Case 2        'CIE-DE1976

                ' Plain Euclidean distance in Lab, e.g. (50, 0, 0) against (53, 4, 0) gives √(9 +
                ' 16) = 5.
                Result = Math.Sqrt((L2 - L1) * (L2 - L1) + (a2 - a1) * (a2 - a1) + (b2 - b1) * (b2 - b1))

            Case 3        'CMC

                ' CMC with lightness factor 2 (dL is divided by 2·SL) and chroma factor 1,
                ' weighted by the first colour's lightness, chroma and hue.
                C1 = Math.Sqrt(a1 * a1 + b1 * b1)
                C2 = Math.Sqrt(a2 * a2 + b2 * b2)

                dC = C1 - C2
                dL = L1 - L2
                da = a1 - a2
                db = b1 - b2

                C3 = (da * da) + (db * db) - (dC * dC)
                If C3 < 0 Then
                    dH = 0
                Else
                    dH = Math.Sqrt(C3)
                End If

                ' Below L = 16 the lightness weight is fixed at 0.511 instead of following the
                ' rational formula.
                If L1 < 16.0 Then
                    SL = 0.511
                Else
                    SL = (0.040975 * L1) / (1.0 + (0.01765 * L1))
                End If

                ' Atan2 returns −180 to 180, so adding 360 to negatives puts the hue in 0 to 360
                ' for the sector test.
                h1 = rad2deg(Math.Atan2(b1, a1))
                If h1 < 0 Then
                    h1 += 360
                ElseIf h1 > 360 Then
                    h1 -= 360
                End If

                SC = ((0.0638 * C1) / (1 + (0.0131 * C1))) + 0.638

                If (164 <= h1) And (h1 <= 345) Then
                    C3 = 0.56 + Math.Abs(0.2 * Math.Cos(deg2rad(h1 + 168)))
                Else
                    C3 = 0.36 + Math.Abs(0.4 * Math.Cos(deg2rad(h1 + 35)))
                End If

                ' T blends by chroma as √(C⁴/(C⁴ + 1900)), so SH tends to SC·C3 for high chroma
                ' and to SC for neutral colours.
                C4 = C1 * C1 * C1 * C1
                T = Math.Sqrt(C4 / (C4 + 1900))
                SH = SC * (T * C3 + 1 - T)
                Result = Math.Sqrt(((dL / (2 * SL)) * (dL / (2 * SL))) + ((dC / SC) * (dC / SC)) + ((dH / SH) * (dH / SH)))

            Case 4        'Perceptual deviation

                ' Absolute chroma difference only, ignoring lightness and hue; a, b of (3, 4)
                ' against (6, 8) gives |10 − 5| = 5.
                Result = Math.Abs(Math.Sqrt(a2 * a2 + b2 * b2) - Math.Sqrt(a1 * a1 + b1 * b1))

            Case 5        'Index distance

                ' Hue-only distance: the a–b distance with the chroma difference removed, clamped
                ' to 0 when negative; (3, 4) against (6, 8) share a hue, so 25 − 25 = 0.
                C3 = Math.Sqrt(a2 * a2 + b2 * b2) - Math.Sqrt(a1 * a1 + b1 * b1)
                C1 = (a2 - a1) * (a2 - a1) + (b2 - b1) * (b2 - b1) - C3 * C3
                If C1 < 0 Then
                    Result = 0
                Else
                    Result = Math.Sqrt(C1)
                End If

            Case 6        'Rotate to CIE-DE1994N

                ' Swaps the two colours through the spare locals h2, h1 and h12, then runs the
                ' mode 1 formula, so the second colour becomes the reference for SC and SH.
                h2 = L1 : h1 = a1 : h12 = b1
                L1 = L2 : a1 = a2 : b1 = b2
                L2 = h2 : a2 = h1 : b2 = h12

                powerOfC1 = a1 * a1
                powerOfC2 = b1 * b1
                powerOfC3 = a2 * a2
                powerOfC4 = b2 * b2

                dL = L1 - L2 : dLSq = dL * dL
                da = a1 - a2 : daSq = da * da
                db = b1 - b2 : dbSq = db * db
                dv = Math.Sqrt(dLSq + daSq + dbSq)

                C1 = Math.Sqrt(powerOfC1 + powerOfC2)
                C2 = Math.Sqrt(powerOfC3 + powerOfC4)

                dC = C1 - C2 : dCSq = dC * dC
                If daSq + dbSq > dCSq Then
                    dH = Math.Sqrt(daSq + dbSq - dCSq)
                Else
                    dH = 0
                End If

                k1 = 0.045
                k2 = 0.015
                SC = 1 + (k1 * C1)
                SH = 1 + (k2 * C1)
                dC = dC / SC
                dH = dH / SH
                Result = Math.Sqrt(dLSq + dC * dC + dH * dH)

            Case 7        'Rotate to CIE-DE2000
                ' Same swap followed by the mode 0 formula; the swap flips only the signs of dL,
                ' dC and the hue distance, which enter squared or as the product dC·dh1, so the
                ' value matches mode 0 up to rounding.
                h2 = L1 : h1 = a1 : h12 = b1
                L1 = L2 : a1 = a2 : b1 = b2
                L2 = h2 : a2 = h1 : b2 = h12

                K = Math.Pow(25, 7)
                powerOfC1 = a1 * a1
                powerOfC2 = b1 * b1
                powerOfC3 = a2 * a2
                powerOfC4 = b2 * b2

                C1 = Math.Sqrt(powerOfC1 + powerOfC2)
                C2 = Math.Sqrt(powerOfC3 + powerOfC4)

                mC = (C1 + C2) / 2
                mC7 = Math.Pow(mC, 7)

                aC1 = 0.5 * (1 - Math.Sqrt(mC7 / (mC7 + K)))

                C3 = (1 + aC1) * a1
                C1 = Math.Sqrt(C3 * C3 + powerOfC2)
                h1 = CieLab2Hue(C3, b1)

                C3 = (1 + aC1) * a2
                C2 = Math.Sqrt(C3 * C3 + powerOfC4)
                h2 = CieLab2Hue(C3, b2)

                dL = L2 - L1
                dC = C2 - C1

                If C1 * C2 = 0 Then
                    dh1 = 0
                Else
                    dH = h2 - h1
                    C3 = Math.Round(dH, 12)
                    If Math.Abs(C3) <= 180 Then
                        dh1 = dH
                    ElseIf C3 > 180 Then
                        dh1 = dH - 360
                    Else
                        dh1 = dH + 360
                    End If
                End If
                dh1 = 2 * Math.Sqrt(C1 * C2) * Math.Sin(deg2rad(dh1 / 2.0))

                dv = (L1 + L2) / 2.0
                da = (C1 + C2) / 2.0

                C3 = h1 + h2
                If C1 * C2 = 0 Then
                    db = C3
                Else
                    C4 = Math.Abs(Math.Round(h1 - h2, 12))
                    If C4 > 180 Then
                        If C3 < 360 Then     'sum < 360
                            db = C3 + 360
                        Else               'sum >= 360
                            db = C3 - 360
                        End If
                    Else
                        db = C3
                    End If
                    db = db / 2
                End If

                T = 1 - 0.17 * Math.Cos(deg2rad(db - 30)) + 0.24 * Math.Cos(deg2rad(2 * db)) + 0.32 * Math.Cos(deg2rad(3 * db + 6)) - 0.2 * Math.Cos(deg2rad(4 * db - 63))

                C3 = db - 275
                C3 = C3 / 25.0
                dTheta = 30 * Math.Exp(-C3 * C3)

                C3 = Math.Pow(da, 7)
                RT = 2 * Math.Sqrt(C3 / (C3 + K))

                C3 = dv - 50
                SL = 1 + 0.015 * (C3 * C3) / Math.Sqrt(20 + C3 * C3)
                SC = 1 + 0.045 * da
                SH = 1 + 0.015 * da * T
                RT = -Math.Sin(deg2rad(2 * dTheta)) * RT

                dL = dL / (kL * SL)
                dC = dC / (kC * SC)
                dh1 = dh1 / (kH * SH)
                Result = Math.Sqrt(dL * dL + dC * dC + dh1 * dh1 + RT * dC * dh1)

            Case 15       'CIE-DE1994
                ' Here dH holds the chroma difference and dv the hue difference; the formula
                ' equals mode 1, with Math.Max doing the clamp.
                C1 = Math.Sqrt(a1 * a1 + b1 * b1)
                C2 = Math.Sqrt(a2 * a2 + b2 * b2)

                dH = C1 - C2

                dv = Math.Sqrt(Math.Max(0, (a2 - a1) * (a2 - a1) + (b2 - b1) * (b2 - b1) - dH * dH))

                dL = L1 - L2
                da = a1 - a2
                db = b1 - b2

                Result = Math.Sqrt(dL * dL + (dH / (1 + 0.045 * C1)) ^ 2 + (dv / (1 + 0.015 * C1)) ^ 2)

            Case 46   'CMC  (l=1,c=1 acceptability)

                ' CMC with lightness and chroma factors of 1: dL is divided by SL alone, unlike
                ' mode 3's 2·SL.
                C1 = Math.Sqrt(System.Math.Pow(a1, 2) + System.Math.Pow(b1, 2))
                C2 = Math.Sqrt(System.Math.Pow(a2, 2) + System.Math.Pow(b2, 2))
                cmcF = Math.Sqrt(System.Math.Pow(C1, 4) / (System.Math.Pow(C1, 4) + 1900))
                ' DtoR takes an Integer, so CInt rounds each cosine angle to a whole degree (to
                ' even at .5), which can make T differ slightly from mode 3's.
                h1 = CieLab2Hue(a1, b1)
                If (h1 < 164) Or (h1 > 345) Then
                    T = 0.36 + Math.Abs(0.4 * Math.Cos(DtoR(CInt(35 + h1))))
                Else
                    T = 0.56 + Math.Abs(0.2 * Math.Cos(DtoR(CInt(168 + h1))))
                End If
                If L1 < 16 Then
                    SL = 0.511
                Else
                    SL = (0.040975 * L1) / (1 + (0.01765 * L1))
                End If
                SC = ((0.0638 * C1) / (1 + (0.0131 * C1))) + 0.638
                SH = ((cmcF * T) + 1 - cmcF) * SC
                dH = Math.Sqrt(Math.Max(0, System.Math.Pow((a2 - a1), 2) + System.Math.Pow((b2 - b1), 2) - System.Math.Pow((C2 - C1), 2)))
                dL = (L2 - L1) / SL
                dC = (C2 - C1) / SC
                dH = dH / SH
                Result = Math.Sqrt(System.Math.Pow(dL, 2) + System.Math.Pow(dC, 2) + System.Math.Pow(dH, 2))

        End Select

        ColorDelta = Result

    End Function

    ''' <summary>
    ''' Hue in degrees from 0 up to 360; the axis cases return fixed angles first so Atan(b/a) never
    ''' divides by zero, and a = b = 0 returns 0.
    ''' </summary>
    Private Function CieLab2Hue(ByVal a As Double, ByVal b As Double) As Double
        Dim Bias As Double = 0.0
        If (a >= 0) And (b = 0) Then Return 0
        If (a < 0) And (b = 0) Then Return 180
        If (a = 0) And (b > 0) Then Return 90
        If (a = 0) And (b < 0) Then Return 270
        ' Bias moves Atan's −90 to 90 result into the right quadrant: a < 0 adds 180 (a = −1, b =
        ' −1 gives 45 + 180 = 225), a > 0 with b < 0 adds 360 (a = 1, b = −1 gives 315).
        If (a > 0) And (b > 0) Then Bias = 0
        If (a < 0) Then Bias = 180
        If (a > 0) And (b < 0) Then Bias = 360
        Return (rad2deg(Math.Atan(b / a)) + Bias)
    End Function

    Private Function deg2rad(ByVal deg As Double) As Double
        Return (deg * Math.PI / 180.0)
    End Function

    Private Function rad2deg(ByVal rad As Double) As Double
        Return (rad / Math.PI * 180.0)
    End Function

    ''' <summary>
    ''' Accepts whole degrees only, so callers round fractional angles first, as mode 46 does with
    ''' CInt.
    ''' </summary>
    Public Function DtoR(ByVal Degree As Integer) As Double
        Dim Radian As Double = Degree * 3.14159265358979 / 180.0
        Return Radian
    End Function

    ''' <summary>
    ''' Chains RGBtoXYZ into XYZtoLAB; DeltaOfColors depends on it for both colours.
    ''' </summary>
    Public Function RGBtoLAB(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As HSB
        Dim hsb As HSB
        Dim hsb1 As HSB
        hsb1 = RGBtoXYZ(R, G, B)
        hsb = XYZtoLAB(hsb1.Hue, hsb1.Saturation, hsb1.Brightness)
        RGBtoLAB = hsb
    End Function

    ''' <summary>
    ''' Chains RGB to XYZ, Lab and LCh, so a neutral colour gets LABtoCH's hue of 360.
    ''' </summary>
    Public Function RGBtoCH(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As HSB
        Dim hsb As HSB
        Dim hsb1 As HSB
        Dim hsb2 As HSB
        hsb1 = RGBtoXYZ(R, G, B)
        hsb2 = XYZtoLAB(hsb1.Hue, hsb1.Saturation, hsb1.Brightness)
        hsb = LABtoCH(hsb2.Hue, hsb2.Saturation, hsb2.Brightness)
        RGBtoCH = hsb
    End Function

    ''' <summary>
    ''' Composes RGBtoXYZ with XYZtoHunterLAB, passing X, Y, Z in field order.
    ''' </summary>
    Public Function RGBtoHunter(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As HSB
        Dim hsb As HSB
        Dim hsb1 As HSB
        hsb1 = RGBtoXYZ(R, G, B)
        hsb = XYZtoHunterLAB(hsb1.Hue, hsb1.Saturation, hsb1.Brightness)
        RGBtoHunter = hsb
    End Function

    ''' <summary>
    ''' Composes RGBtoXYZ with XYZtoLUV, passing X, Y, Z in field order.
    ''' </summary>
    Public Function RGBtoLUV(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As HSB
        Dim hsb As HSB
        Dim hsb1 As HSB
        hsb1 = RGBtoXYZ(R, G, B)
        hsb = XYZtoLUV(hsb1.Hue, hsb1.Saturation, hsb1.Brightness)
        RGBtoLUV = hsb
    End Function

    ''' <summary>
    ''' Composes RGBtoXYZ with XYZtoYxy, passing X, Y, Z in field order.
    ''' </summary>
    Public Function RGBtoYxy(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As HSB
        Dim hsb As HSB
        Dim hsb1 As HSB
        hsb1 = RGBtoXYZ(R, G, B)
        hsb = XYZtoYxy(hsb1.Hue, hsb1.Saturation, hsb1.Brightness)
        RGBtoYxy = hsb
    End Function


End Module

Namespace My.Resources

'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module Resources

    ''' <summary>
    ''' Created on first use by the ResourceManager property and kept for later calls.
    ''' </summary>
    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            ' Lazy creation: the manager for the "ImageAreaSelection.Resources" set in this
            ' assembly is built on the first call, and the same instance is returned afterwards.
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ImageAreaSelection.Resources", GetType(Resources).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property
End Module
End Namespace

Namespace My

<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' One shared instance, wrapped by ApplicationSettingsBase.Synchronized so access to its
    ''' settings is synchronised across threads.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    ''' <summary>
    ''' Records whether the shutdown handler has been attached, so it is added only once.
    ''' </summary>
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        ' Saves settings at shutdown only when the application's save-on-exit option is on.
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region

    Public Shared ReadOnly Property [Default]() As MySettings
        Get

#If _MyType = "WindowsForms" Then
                   ' Double-checked lock: the unlocked test skips the lock once the handler is in
                   ' place, and the second test inside stops two threads that both passed the
                   ' first from attaching it twice.
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
            Return defaultInstance
        End Get
    End Property
End Class
End Namespace

Namespace My
<Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
Friend Module MySettingsProperty

    ''' <summary>
    ''' Returns MySettings.Default, so reading My.Settings also triggers the one-time
    ''' shutdown-handler registration.
    ''' </summary>
    <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
    Friend ReadOnly Property Settings() As Global.ImageAreaSelection.My.MySettings
        Get
            Return Global.ImageAreaSelection.My.MySettings.Default
        End Get
    End Property
End Module
End Namespace
