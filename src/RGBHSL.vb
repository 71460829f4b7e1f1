' Converts colors between System.Drawing RGB and hue/saturation/lightness so one of those three
' can be set or scaled while the rest of the color stays put. Each Set and Modify function follows
' the same path: RGBtoHSL reads the color through the Color methods, one HSL field is changed, and
' HSLtoRGB rebuilds an opaque color. The original alpha is then applied again.
Imports System.Math
Imports System.Drawing
Public Class RGBHSL

#Region "Class Definitions"
    ''' <summary>
    ''' Hue, saturation and lightness are each kept as a fraction from 0 to 1. Every setter clamps,
    ''' so assigning 1.3 stores 1 and -0.2 stores 0, which also caps what the Modify functions can
    ''' produce.
    ''' </summary>
    Public Class HSL
        Private _h As Double
        Private _s As Double
        Private _l As Double

        Public Property H() As Double
            Get
                Return _h
            End Get
            Set(ByVal Value As Double)
                _h = Value
                _h = IIf(_h > 1, 1, IIf(_h < 0, 0, _h))
            End Set
        End Property
        Public Property S() As Double
            Get
                Return _s
            End Get
            Set(ByVal Value As Double)
                _s = Value
                _s = IIf(_s > 1, 1, IIf(_s < 0, 0, _s))
            End Set
        End Property
        Public Property L() As Double
            Get
                Return _l
            End Get
            Set(ByVal Value As Double)
                _l = Value
                _l = IIf(_l > 1, 1, IIf(_l < 0, 0, _l))
            End Set
        End Property


    End Class

#End Region

#Region "Public Functions"
    ' These functions are what you would normally be calling
    Public Shared Function SetBrightness(ByVal c As Color, ByVal brightness As Double) As Color
        ' The HSL round trip loses alpha, so FromArgb(c.A, ...) puts the caller's alpha back on
        ' the opaque color HSLtoRGB returns.
        Dim ThisHSL As HSL = RGBtoHSL(c)
        ThisHSL.L = brightness
        Return Color.FromArgb(c.A, HSLtoRGB(ThisHSL))
    End Function
    Public Shared Function ModifyBrightness(ByVal c As Color, ByVal brightness As Double) As Color
        Dim ThisHSL As HSL = RGBtoHSL(c)
        ' The factor scales the current lightness; for example, 0.8 times 1.5 gives 1.2, which the
        ' setter clamps to 1, giving white.
        ThisHSL.L *= brightness
        Return Color.FromArgb(c.A, HSLtoRGB(ThisHSL))
    End Function

    Public Shared Function SetSaturation(ByVal c As Color, ByVal Saturation As Double) As Color
        Dim ThisHSL As HSL = RGBtoHSL(c)
        ThisHSL.S = Saturation
        Return Color.FromArgb(c.A, HSLtoRGB(ThisHSL))
    End Function
    Public Shared Function ModifySaturation(ByVal c As Color, ByVal Saturation As Double) As Color
        Dim ThisHSL As HSL = RGBtoHSL(c)
        ThisHSL.S *= Saturation
        Return Color.FromArgb(c.A, HSLtoRGB(ThisHSL))
    End Function

    Public Shared Function SetHue(ByVal c As Color, ByVal Hue As Double) As Color
        Dim ThisHSL As HSL = RGBtoHSL(c)
        ThisHSL.H = Hue
        Return Color.FromArgb(c.A, HSLtoRGB(ThisHSL))
    End Function
    Public Shared Function ModifyHue(ByVal c As Color, ByVal Hue As Double) As Color
        Dim ThisHSL As HSL = RGBtoHSL(c)
        ' Hue is a fraction of the wheel, so 0.5 times 2 gives 1, which HSLtoRGB wraps to the same
        ' red as 0.
        ThisHSL.H *= Hue
        Return Color.FromArgb(c.A, HSLtoRGB(ThisHSL))
    End Function
    Public Shared Function HSLtoRGB(ByVal hsl As HSL) As Color
        Dim r As Double = 0
        Dim g As Double = 0
        Dim B As Double = 0

        ' If the lightness value is zero, there is no color
        If hsl.L = 0 Then
            r = 0
            g = 0
            B = 0
        Else
            ' If saturation is zero, than it's simply a shade of gray from black to white
            If hsl.S = 0 Then
                r = hsl.L
                g = hsl.L
                B = hsl.L
            Else
                ' temp2 is the largest channel value and temp1 the smallest; for H 0, S 1, L 0.5
                ' they are 1 and 0.
                Dim temp2 As Double = IIf(hsl.L <= 0.5, hsl.L * (1 + hsl.S), hsl.L + hsl.S - hsl.L * hsl.S)
                Dim temp1 As Double = 2 * hsl.L - temp2
                'red first, then green, then blue.
                Dim t As Double() = New Double() {hsl.H + (1 / 3), hsl.H, hsl.H - (1 / 3)}
                Dim rgb As Double() = New Double(2) {}
                For j As Integer = 0 To 2
                    ' Wraps each offset hue back into 0 to 1 so it can be placed on the piecewise
                    ' curve below.
                    If t(j) < 0 Then t(j) += 1
                    If t(j) > 1 Then t(j) -= 1
                    ' (6 * t < 1)
                    If (6 * t(j) < 1) Then
                        rgb(j) = temp1 + (temp2 - temp1) * t(j) * 6
                        ' (2 * t < 1)
                    ElseIf (2 * t(j) < 1) Then
                        rgb(j) = temp2
                        ' (3 * t < 2)
                    ElseIf (3 * t(j) < 2) Then
                        rgb(j) = temp1 + (temp2 - temp1) * ((2 / 3) - t(j)) * 6
                        ' Else...
                    Else
                        rgb(j) = temp1
                    End If
                Next
                r = rgb(0)
                g = rgb(1)
                B = rgb(2)
            End If
        End If
        ' CInt rounds each channel fraction to the nearest whole value in the 0 to 255 range.
        Return Color.FromArgb(CInt(255 * r), CInt(255 * g), CInt(255 * B))
    End Function
    Public Shared Function RGBtoHSL(ByVal c As Color) As HSL
        Dim ThisHSL As New HSL
        ' GetHue returns degrees from 0 to 360, so dividing by 360 gives the fraction HSL expects.
        ' GetBrightness and GetSaturation are already fractions.
        ThisHSL.H = c.GetHue / 360.0
        ThisHSL.L = c.GetBrightness
        ThisHSL.S = c.GetSaturation

        Return ThisHSL

    End Function

#End Region
End Class
