' Converts a clicked pixel into a chosen colour model, builds a tolerance window around it, and
' tests other colours against that window. The calls run in order: Reddelta fills a
' clickcolortype, MinMaxDelta turns it and a delta into module-level bounds, and comparDelta then
' reads those bounds for each candidate colour. Because the bounds, deltad and the conversion
' scratch value are module fields, every caller shares one window at a time. The file also defines
' a license type and a provider. The provider looks for a key in the license context, the registry
' and then a .lic file, and grades each key it finds as full, evaluation or rejected.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports Microsoft.VisualBasic

Module cod

    ''' <summary>
    ''' Picks which hsbmod conversion Reddelta calls and which scaling and comparison branch
    ''' applies; RGBt keeps the raw channels, and LABt compares by one distance instead of
    ''' per-component windows.
    ''' </summary>
    Public Enum colormodeltype
        RGBt = 0
        LABt = 1
        LABrt = 2
        HSLt = 3
        HSBt = 4
        LABtoCHt = 5
        LUVt = 6
        YCbCrt = 7
        YUVt = 8
        CMYKt = 9
        XYZt = 10
        Huntert = 11
        Yxyt = 12
    End Enum

    ''' <summary>
    ''' The three digits flag which channels take part in the range test: the first is rr or h, the
    ''' second gg or s, the third bb or l. rgb000 tests none, so comparDelta's raw result stays 0.
    ''' </summary>
    Public Enum modelcomponentstype
        rgb111 = 0
        rgb110 = 1
        rgb101 = 2
        rgb100 = 3
        rgb011 = 4
        rgb010 = 5
        rgb001 = 6
        rgb000 = 7
    End Enum

    ''' <summary>
    ''' rr/gg/bb are written only for RGBt, and h/s/l hold the three scaled components for every
    ''' other model; clickcol is neither read nor written in this module.
    ''' </summary>
    Public Structure clickcolortype
        Public clickcol As Integer
        Public rr As Integer
        Public gg As Integer
        Public bb As Integer
        Public h As Double
        Public s As Double
        Public l As Double
    End Structure

    ''' <summary>
    ''' Scales a 0–360 component toward 0–255; a hue of 180 becomes about 127.5.
    ''' </summary>
    Const k360to255 As Double = 0.7083333333
    ''' <summary>
    ''' Scales a fraction up to the 0–255 range, so 0.5 becomes 127.5.
    ''' </summary>
    Const ksltorgb As Double = 255.0R

    ''' <summary>
    ''' Scratch result of Reddelta's last conversion; its Hue, Saturation and Brightness carry the
    ''' three components of whichever model was converted.
    ''' </summary>
    Dim clickcolorLAB As hsbmod.HSB

    ''' <summary>
    ''' RGB bounds set by MinMaxDelta; they can fall below 0 or above 255 because delta is added
    ''' without clamping.
    ''' </summary>
    Dim rrmin As Integer, ggmin As Integer, bbmin As Integer, rrmax As Integer, ggmax As Integer, bbmax As Integer

    ''' <summary>
    ''' Per-component windows for models other than RGBt and LABt. The LABt branch of comparDelta
    ''' overwrites hhMin with a distance, so after it runs hhMin no longer holds a bound.
    ''' </summary>
    Dim hhMin As Double, hhMax As Double
    Dim ssMin As Double, ssMax As Double
    Dim llMin As Double, llMax As Double
    Dim deltad As Double

    ''' <summary>
    ''' Converts pix into colorModel and writes scaled components into clickcolor; components is not
    ''' read. For RGBt no case matches, so clickcolorLAB keeps a stale value that goes unused.
    ''' </summary>
    Public Sub Reddelta(ByRef clickcolor As clickcolortype, ByVal pix As Color, ByVal colorModel As colormodeltype, ByVal components As modelcomponentstype)

        Select Case colorModel
            Case colormodeltype.LABt
                clickcolorLAB = hsbmod.RGBtoLAB(pix.R, pix.G, pix.B)
            Case colormodeltype.LABrt
                clickcolorLAB = hsbmod.RGBtoLAB(pix.R, pix.G, pix.B)
            Case colormodeltype.HSLt
                clickcolorLAB = hsbmod.RGBtoHSL(pix.R, pix.G, pix.B)
            Case colormodeltype.HSBt
                clickcolorLAB = hsbmod.RGBtoHSB(pix.R, pix.G, pix.B)
            Case colormodeltype.LABtoCHt
                clickcolorLAB = hsbmod.RGBtoCH(pix.R, pix.G, pix.B)
            Case colormodeltype.LUVt
                clickcolorLAB = hsbmod.RGBtoLUV(pix.R, pix.G, pix.B)
            Case colormodeltype.YCbCrt
                clickcolorLAB = hsbmod.RGBtoYCbCr(pix.R, pix.G, pix.B)
            Case colormodeltype.YUVt
                clickcolorLAB = hsbmod.RGBtoYUV(pix.R, pix.G, pix.B)
            Case colormodeltype.CMYKt
                clickcolorLAB = hsbmod.RGBtoCMYK(pix.R, pix.G, pix.B)
            Case colormodeltype.XYZt
                clickcolorLAB = hsbmod.RGBtoXYZ(pix.R, pix.G, pix.B)
            Case colormodeltype.Huntert
                clickcolorLAB = hsbmod.RGBtoHunter(pix.R, pix.G, pix.B)
            Case colormodeltype.Yxyt
                clickcolorLAB = hsbmod.RGBtoYxy(pix.R, pix.G, pix.B)
        End Select


        ' RGBt writes only rr/gg/bb and leaves h/s/l as they were, so callers must not read h/s/l
        ' for this model.
        If colorModel = colormodeltype.RGBt Then

            clickcolor.rr = pix.R
            clickcolor.gg = pix.G
            clickcolor.bb = pix.B

        ElseIf colorModel = colormodeltype.LABtoCHt Then

            ' Hue is stretched by 2.5, saturation doubled and brightness scaled by k360to255: Hue
            ' 40, Saturation 30, Brightness 90 give h 100, s 60, l 63.75.
            clickcolor.h = 2.5 * clickcolorLAB.Hue
            clickcolor.s = 2.0 * clickcolorLAB.Saturation
            clickcolor.l = k360to255 * clickcolorLAB.Brightness

        ElseIf colorModel = colormodeltype.HSLt Then

            ' Scaling puts all three components on roughly one scale so a single delta fits each:
            ' hue 360 gives 255 and a fraction of 1 gives 255.
            clickcolor.h = k360to255 * clickcolorLAB.Hue
            clickcolor.s = ksltorgb * clickcolorLAB.Saturation
            clickcolor.l = ksltorgb * clickcolorLAB.Brightness

        ElseIf colorModel = colormodeltype.HSBt Then

            ' Same scaling as HSLt.
            clickcolor.h = k360to255 * clickcolorLAB.Hue
            clickcolor.s = ksltorgb * clickcolorLAB.Saturation
            clickcolor.l = ksltorgb * clickcolorLAB.Brightness

        ElseIf colorModel = colormodeltype.LABrt Then

            ' Only the first component is stretched by 2.5; the other two pass through unchanged.
            clickcolor.h = 2.5 * clickcolorLAB.Hue
            clickcolor.s = clickcolorLAB.Saturation
            clickcolor.l = clickcolorLAB.Brightness

        ElseIf colorModel = colormodeltype.XYZt Then

            ' All three components are stretched by 2.5.
            clickcolor.h = 2.5 * clickcolorLAB.Hue
            clickcolor.s = 2.5 * clickcolorLAB.Saturation
            clickcolor.l = 2.5 * clickcolorLAB.Brightness

        ElseIf colorModel = colormodeltype.Huntert Then

            clickcolor.h = 2.5 * clickcolorLAB.Hue
            clickcolor.s = clickcolorLAB.Saturation
            clickcolor.l = clickcolorLAB.Brightness

        ElseIf colorModel = colormodeltype.Yxyt Then

            ' The first component is stretched by 2.5 and the other two are scaled as fractions by
            ' ksltorgb.
            clickcolor.h = 2.5 * clickcolorLAB.Hue
            clickcolor.s = ksltorgb * clickcolorLAB.Saturation
            clickcolor.l = ksltorgb * clickcolorLAB.Brightness

        ElseIf colorModel = colormodeltype.LUVt Then

            clickcolor.h = 2.5 * clickcolorLAB.Hue
            clickcolor.s = clickcolorLAB.Saturation
            clickcolor.l = clickcolorLAB.Brightness

        Else
            ' LABt, YCbCrt, YUVt and CMYKt reach this branch and keep the converted values
            ' unscaled.
            clickcolor.h = clickcolorLAB.Hue
            clickcolor.s = clickcolorLAB.Saturation
            clickcolor.l = clickcolorLAB.Brightness

        End If

    End Sub

    ''' <summary>
    ''' Returns 1 when argum lies inside the window around the clicked colour and 0 otherwise,
    ''' inverted when InrangeOrFrombackgr is non-zero. MinMaxDelta must run first with the same
    ''' model. clickcolor is read only by the LABt branch.
    ''' </summary>
    Public Function comparDelta(ByVal colorModel As colormodeltype, ByVal components As modelcomponentstype, ByVal InrangeOrFrombackgr As Integer, ByRef argum As clickcolortype, ByRef clickcolor As clickcolortype) As Integer

        ' mo starts at 0. An unlisted model or component choice, or rgb000, yields 0, or 1 once
        ' inverted.
        Dim mo As Integer

        If colorModel = colormodeltype.RGBt Then
            Select Case components
                Case modelcomponentstype.rgb111

                    ' With clicked rr 100 and delta 10 the window is 90..110, so argum.rr 95
                    ' passes and 111 fails.
                    If (argum.rr >= rrmin And argum.rr <= rrmax And argum.gg >= ggmin And argum.gg <= ggmax And argum.bb >= bbmin And argum.bb <= bbmax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb110

                    If (argum.rr >= rrmin And argum.rr <= rrmax And argum.gg >= ggmin And argum.gg <= ggmax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb101

                    If (argum.rr >= rrmin And argum.rr <= rrmax And argum.bb >= bbmin And argum.bb <= bbmax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb100

                    If (argum.rr >= rrmin And argum.rr <= rrmax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb011

                    If (argum.gg >= ggmin And argum.gg <= ggmax And argum.bb >= bbmin And argum.bb <= bbmax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb010

                    If (argum.gg >= ggmin And argum.gg <= ggmax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb001

                    If (argum.bb >= bbmin And argum.bb <= bbmax) Then
                        mo = 1
                    End If

                ' No channel is tested, so mo stays 0.
                Case modelcomponentstype.rgb000

            End Select


        ElseIf colorModel = colormodeltype.LABt Then
            ' hsbmod.ColorDelta reduces the two colours to one distance for the chosen components,
            ' and a distance up to deltad matches: a distance of 7.5 with delta 10 gives 1.
            hhMin = hsbmod.ColorDelta(components, clickcolor.h, clickcolor.s, clickcolor.l, argum.h, argum.s, argum.l)
            mo = IIf(hhMin <= deltad, 1, 0)

        Else
            Select Case components
                Case modelcomponentstype.rgb111

                    ' Bounds come from MinMaxDelta's Else branch, so argum's h/s/l must already be
                    ' scaled the same way Reddelta scales clickcolor.
                    If (argum.h >= hhMin And argum.h <= hhMax And argum.s >= ssMin And argum.s <= ssMax And argum.l >= llMin And argum.l <= llMax) Then
                        mo = 1
                    End If


                Case modelcomponentstype.rgb110

                    If (argum.h >= hhMin And argum.h <= hhMax And argum.s >= ssMin And argum.s <= ssMax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb101

                    If (argum.h >= hhMin And argum.h <= hhMax And argum.l >= llMin And argum.l <= llMax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb100

                    If (argum.h >= hhMin And argum.h <= hhMax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb011

                    If (argum.s >= ssMin And argum.s <= ssMax And argum.l >= llMin And argum.l <= llMax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb010

                    If (argum.s >= ssMin And argum.s <= ssMax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb001

                    If (argum.l >= llMin And argum.l <= llMax) Then
                        mo = 1
                    End If

                Case modelcomponentstype.rgb000


            End Select

        End If
        ' Zero returns the in-range flag unchanged; any other value flips it, so mo 1 becomes 0.
        comparDelta = IIf(InrangeOrFrombackgr = 0, mo, 1 - mo)

    End Function

    ''' <summary>
    ''' Stores delta and builds symmetric windows around clickcolor for later comparDelta calls;
    ''' components is not read, so all windows are set.
    ''' </summary>
    Public Sub MinMaxDelta(ByRef clickcolor As clickcolortype, ByVal delta As Integer, ByVal colorModel As colormodeltype, ByVal components As modelcomponentstype)

        deltad = delta

        If colorModel = colormodeltype.RGBt Then

            ' rr 250 with delta 10 gives 240..260, outside the byte range on the high side.
            rrmin = clickcolor.rr - delta
            rrmax = clickcolor.rr + delta
            ggmin = clickcolor.gg - delta
            ggmax = clickcolor.gg + delta
            bbmin = clickcolor.bb - delta
            bbmax = clickcolor.bb + delta

        ElseIf colorModel = colormodeltype.LABt Then

        Else

            ' One delta spans all three scaled components: h 127.5 with delta 10 covers
            ' 117.5..137.5.
            hhMin = clickcolor.h - deltad
            hhMax = clickcolor.h + deltad

            ssMin = clickcolor.s - deltad
            ssMax = clickcolor.s + deltad

            llMin = clickcolor.l - deltad
            llMax = clickcolor.l + deltad


        End If
    End Sub


End Module

''' <summary>
''' Returned by the provider; evaluation is True when the key was accepted only through the
''' evaluation marker.
''' </summary>
Class MyCustomLicense
    Inherits License

    Private p_LicenseKey As String

    Private m_evaluation As Boolean

    Public Overrides ReadOnly Property LicenseKey() As String
        Get
            Return p_LicenseKey
        End Get
    End Property

    Public Sub New(ByVal Key As String, ByVal eval As Boolean)
        p_LicenseKey = Key
        m_evaluation = eval
    End Sub

    Public Overrides Sub Dispose()
        ' This method does nothing for now.
    End Sub

    Public Property evaluation() As Boolean
        Get
            Return m_evaluation
        End Get
        Set(ByVal Value As Boolean)
            m_evaluation = Value
        End Set
    End Property

End Class

Class MyCustomLicenseProvider
    Inherits LicenseProvider
    ' Keys are looked up in the license context cache, the registry
    ' or a .LIC file next to the assembly.


    Private t As Type

    ''' <summary>
    ''' Tries the context's saved key (runtime only), then a LicenseKey registry value under a
    ''' per-type subkey, then a .lic file named after the type in the assembly's folder. It returns
    ''' the first accepted key as a full license (result 1) or an evaluation license (result 2), and
    ''' keys from the registry or file are saved into the context.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License


        Dim astr, path, filepath As String
        Dim RegKey As Microsoft.Win32.RegistryKey
        Dim lic As MyCustomLicense = Nothing
        Dim key As String = Nothing

        ' Kept in the field because IsKeyValid takes only the key and reads the type from t.
        t = type

        ' First, look for a cached key in either the LicenseContext or LicenseManager.
        If Not context Is Nothing AndAlso context.UsageMode = LicenseUsageMode.Runtime Then
            key = context.GetSavedLicenseKey(type, Nothing)

            If Not key Is Nothing AndAlso Me.IsKeyValid(key) = 1 Then
                lic = New MyCustomLicense(key, False)
                Return lic
            End If
            If Not key Is Nothing AndAlso Me.IsKeyValid(key) = 2 Then
                lic = New MyCustomLicense(key, True)
                Return lic
            End If
            ' A rejected cached key is dropped before the registry lookup.
            key = Nothing
        End If

        ' Find a key in the registry.
        RegKey = _
          Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\MyCompany\" & type.ToString)
        If Not RegKey Is Nothing Then

            key = CStr(RegKey.GetValue("LicenseKey", Nothing))
            If Not key Is Nothing AndAlso Me.IsKeyValid(key) = 1 Then
                lic = New MyCustomLicense(key, False)
                context.SetSavedLicenseKey(type, lic.LicenseKey)
                Return lic
            End If
            If Not key Is Nothing AndAlso Me.IsKeyValid(key) = 2 Then
                lic = New MyCustomLicense(key, True)
                context.SetSavedLicenseKey(type, lic.LicenseKey)
                Return lic
            End If
            key = Nothing
        End If

        ' Get the path of the DLL.
        path = Nothing
        If Not context Is Nothing Then
            Dim rs As System.ComponentModel.Design.ITypeResolutionService
            ' At design time the type resolution service can supply the assembly path; otherwise
            ' the module's own file path is used.
            rs = CType(context.GetService(GetType(System.ComponentModel.Design.ITypeResolutionService)), System.ComponentModel.Design.ITypeResolutionService)
            If Not rs Is Nothing Then
                path = rs.GetPathOfAssembly(type.Assembly.GetName)
            End If
        End If
        If path Is Nothing Then
            path = type.Module.FullyQualifiedName
        End If
        astr = System.IO.Path.GetDirectoryName(path)

        ' Fetch the key from a file.

        filepath = astr + "\\" + type.FullName + ".lic"
        If System.IO.File.Exists(filepath) Then
            Dim stream As System.IO.Stream = New System.IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Dim sr As New System.IO.StreamReader(stream)
            ' The whole file content is taken as the key.
            key = sr.ReadToEnd
            sr.Close()

            If Me.IsKeyValid(key) = 1 Then

                lic = New MyCustomLicense(key, False)
                context.SetSavedLicenseKey(type, lic.LicenseKey)
                Return lic
            End If
            If Me.IsKeyValid(key) = 2 Then

                lic = New MyCustomLicense(key, True)
                context.SetSavedLicenseKey(type, lic.LicenseKey)
                Return lic
            End If
            ' A file that exists but holds no accepted key always throws, whatever allowExceptions
            ' says.
            Throw New Exception("License file not valid: ")
        End If

        ' With no file, allowExceptions decides between throwing and returning Nothing.
        If allowExceptions Then

            Throw New Exception("License file not found: " + filepath)
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns 1 when the key contains [Licensed] (case-insensitive) and its eight characters from
    ''' position 65 equal the eight from position 31 of the expected key for t. It returns 2 when
    ''' the key contains [evaluation], and 0 otherwise. The licensed test runs first, so a key with
    ''' both markers and matching characters counts as full.
    ''' </summary>
    Private Function IsKeyValid(ByVal LicenseKey As String) As Integer
        Dim ma1 As String
        Dim ma2 As String
        Dim licken As String

        licken = Me.GetValidLicenseKey(t)

        ma1 = Mid(licken, 31, 8)
        ma2 = Mid(LicenseKey, 65, 8)

        If InStr(LicenseKey, "[Licensed]", CompareMethod.Text) > 0 And ma1 = ma2 Then
            Return 1
        ElseIf InStr(LicenseKey, "[evaluation]", CompareMethod.Text) > 0 Then
            Return 2
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Builds the expected key as the type's full name, a colon, and the hash of the name plus a
    ''' fixed suffix in uppercase hexadecimal, right-aligned in eight characters. For type A.B the
    ''' result is "A.B:" followed by eight characters.
    ''' </summary>
    Public Function GetValidLicenseKey(ByVal Type As System.Type) As String
        Dim wer As Integer = (Type.FullName & "doejohn").GetHashCode
        Dim wf As String = String.Format("{0}:{1,8:X}", Type.FullName, wer)

        Return wf

    End Function

End Class
