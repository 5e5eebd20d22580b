Imports System.Drawing

Namespace LibLorbeto.cColours

''' <summary>
''' Shared palette and helpers for tinting colours. Every helper below rebuilds its result with the
''' three-argument Color.FromArgb, so the result is always fully opaque and any alpha on the input
''' is lost.
''' </summary>
Public Module modColours

    '* * * Colours used for hilites etc. * * *
    Public BlackInk As Color = Color.Black
    ''' <summary>
    ''' The three-argument FromArgb sets alpha to 255; each component must lie in the range 0 to 255.
    ''' </summary>
    Public RedInk As Color = Color.FromArgb(255, 0, 0)
    Public DarkRedInk As Color = Color.FromArgb(192, 0, 0)
    Public BlueInk As Color = Color.FromArgb(0, 0, 255)
    Public GreyInk As Color = Color.FromArgb(128, 128, 128)
    Public FaintGreyInk As Color = Color.FromArgb(248, 248, 248)
    Public LightGreyInk As Color = Color.FromArgb(192, 192, 192)
    Public PaleGreyInk As Color = Color.FromArgb(240, 240, 240)
    Public DarkGreyInk As Color = Color.FromArgb(40, 40, 40)
    Public MidBlueInk As Color = Color.FromArgb(0, 204, 238)
    Public TurquoiseInk As Color = Color.FromArgb(0, 170, 221)
    Public PaleOrangeInk As Color = Color.FromArgb(255, 170, 51)
    Public LightRed As Color = Color.FromArgb(255, 140, 140)
    Public PurpleInk As Color = Color.FromArgb(128, 0, 128)
    Public LightBlueInk As Color = Color.FromArgb(0, 255, 255)
    Public OrangeInk As Color = Color.FromArgb(255, 128, 0)
    Public WhiteInk As Color = Color.White
    Public BrownInk As Color = Color.FromArgb(128, 64, 0)
    Public GreenInk As Color = Color.FromArgb(0, 176, 0)
    Public DarkGreenInk As Color = Color.FromArgb(0, 128, 0)
    Public PaleGreenInk As Color = Color.FromArgb(128, 255, 128)
    ''' <summary>
    ''' In the GreyN series a higher number means a darker grey: Grey100 is 0, Grey50 is 128 and
    ''' Grey0 is 255. The steps at the dark end are uneven: Grey95 is 8 and Grey90 is 24.
    ''' </summary>
    Public Grey100 As Color = Color.FromArgb(0, 0, 0)
    Public Grey95 As Color = Color.FromArgb(8, 8, 8)
    Public Grey90 As Color = Color.FromArgb(24, 24, 24)
    Public Grey85 As Color = Color.FromArgb(37, 37, 37)
    Public Grey80 As Color = Color.FromArgb(50, 50, 50)
    Public Grey75 As Color = Color.FromArgb(63, 63, 63)
    Public Grey70 As Color = Color.FromArgb(77, 77, 77)
    Public Grey65 As Color = Color.FromArgb(90, 90, 90)
    Public Grey60 As Color = Color.FromArgb(103, 103, 103)
    Public Grey55 As Color = Color.FromArgb(115, 115, 115)
    Public Grey50 As Color = Color.FromArgb(128, 128, 128)
    Public Grey45 As Color = Color.FromArgb(141, 141, 141)
    Public Grey40 As Color = Color.FromArgb(154, 154, 154)
    Public Grey35 As Color = Color.FromArgb(167, 167, 167)
    Public Grey30 As Color = Color.FromArgb(180, 180, 180)
    Public Grey25 As Color = Color.FromArgb(193, 193, 193)
    Public Grey20 As Color = Color.FromArgb(206, 206, 206)
    Public Grey15 As Color = Color.FromArgb(218, 218, 218)
    Public Grey10 As Color = Color.FromArgb(230, 230, 230)
    Public Grey5 As Color = Color.FromArgb(242, 242, 242)
    Public Grey0 As Color = Color.FromArgb(255, 255, 255)
    Public YellowInk As Color = Color.FromArgb(255, 255, 0)
    Public DarkYellowInk As Color = Color.FromArgb(96, 96, 0)
    Public PinkInk As Color = Color.FromArgb(255, 192, 255)
    Public PastelRed As Color = Color.FromArgb(255, 192, 192)
    Public PastelOrange As Color = Color.FromArgb(255, 208, 0)
    Public PastelYellow As Color = Color.FromArgb(255, 255, 192)
    Public PastelGreen As Color = Color.FromArgb(192, 255, 192)
    Public PastelCyan As Color = Color.FromArgb(192, 255, 255)
    Public PastelBlue As Color = Color.FromArgb(192, 192, 255)
    Public PastelPurple As Color = Color.FromArgb(255, 192, 255)
    Public FaintGreen As Color = Color.FromArgb(225, 252, 222)
    Public FaintRed As Color = Color.FromArgb(255, 246, 243)

    ''' <summary>
    ''' GetBrightness is the HSL lightness, (max + min) / 510. Pure red (255,0,0) gives exactly 0.5,
    ''' so it is darkened by 100 to (155,0,0). Grey85 (37) gives about 0.145, so it is lightened to
    ''' 137.
    ''' </summary>
    Public Function MakeContrast(ByVal C As Color) As Color
        'this function calculates a lighter contrast where the original is dark, and a darker color where the original is light.
        Dim Adjustment As Integer
        Dim B As Single = C.GetBrightness
        Try
            ' A brightness of exactly 0.5 goes to this first branch and is darkened.
            If B >= 0.5 Then
                Adjustment = -100
            ElseIf B <= 0.5 Then
                Adjustment = 100
            End If
        Catch ex As Exception
            'on error, return the original color
            Return C
        End Try
        'return the adjusted color
        Return Color.FromArgb(Adjust(C.R, Adjustment), Adjust(C.G, Adjustment), Adjust(C.B, Adjustment))
    End Function

    ''' <summary>
    ''' There are four brightness bands. At 0.75 and above, the colour is darkened by Adjustment.
    ''' From 0.5 up to 0.75, it is darkened by twice Adjustment. At 0.25 and below, it is lightened
    ''' by Adjustment. Between 0.25 and 0.5, it is lightened by twice Adjustment. For example,
    ''' Grey50 (128) with Adjustment 40 has brightness about 0.502, so it is darkened by 80 to 48.
    ''' An Adjustment of 150 is treated as 50.
    ''' </summary>
    Public Function DimOrBrighten(ByVal C As Color, ByVal Adjustment As Integer) As Color
        'this function darkens a light colour and lightens a dark colour.
        Dim B As Single = C.GetBrightness
        'adjustment values outside 0 to 100 are replaced with 50
        If Adjustment < 0 Or Adjustment > 100 Then Adjustment = 50
        Try
            ' The bands must be tested in this order. Testing 0.5 before 0.75 would send every
            ' bright colour to the double-darken branch.
            If B >= 0.75 Then
                'if the start colour is bright, darken by the adjustment
                Return Color.FromArgb(Adjust(C.R, -Adjustment), Adjust(C.G, -Adjustment), Adjust(C.B, -Adjustment))
            ElseIf B >= 0.5 Then
                'if the start colour is only intermediate, darken by double the adjustment
                Return Color.FromArgb(Adjust(C.R, (-Adjustment * 2)), Adjust(C.G, (-Adjustment * 2)), Adjust(C.B, (-Adjustment * 2)))
            ElseIf B <= 0.25 Then
                'if the start colour is dark, lighten by the adjustment
                Return Color.FromArgb(Adjust(C.R, (Adjustment)), Adjust(C.G, (Adjustment)), Adjust(C.B, (Adjustment)))
            Else
                'if the start colour is intermediate brightness, use double the adjustment
                Return Color.FromArgb(Adjust(C.R, (Adjustment * 2)), Adjust(C.G, (Adjustment * 2)), Adjust(C.B, (Adjustment * 2)))
            End If
        Catch ex As Exception
            'on error, return the original color
            Return C
        End Try
    End Function

    ''' <summary>
    ''' Adjustment is not range-checked here. A negative value lightens instead of darkening, and
    ''' Adjust clamps each band to the range 0 to 255.
    ''' </summary>
    Public Function Darken(ByVal C As Color, ByVal Adjustment As Integer) As Color
        'this function darkens the colour by the given amount
        Dim B As Single = C.GetBrightness
        Try
            'return the adjusted color
            Return Color.FromArgb(Adjust(C.R, -Adjustment), Adjust(C.G, -Adjustment), Adjust(C.B, -Adjustment))
        Catch ex As Exception
            'on error, return the original color
            Return C
        End Try
    End Function

    ''' <summary>
    ''' Adjustment is not range-checked here. A negative value darkens instead of lightening, and
    ''' Adjust clamps each band to the range 0 to 255.
    ''' </summary>
    Public Function Lighten(ByVal C As Color, ByVal Adjustment As Integer) As Color
        'this function lightens the colour by the given amount
        Dim B As Single = C.GetBrightness
        Try
            'return the adjusted color
            Return Color.FromArgb(Adjust(C.R, Adjustment), Adjust(C.G, Adjustment), Adjust(C.B, Adjustment))
        Catch ex As Exception
            'on error, return the original color
            Return C
        End Try
    End Function

    ''' <summary>
    ''' Adds Adjustment to one colour band and clamps the result to 0 to 255, so FromArgb never
    ''' receives an out-of-range component. For example, 200 + 100 returns 255, 30 - 100 returns 0,
    ''' and an Adjustment of 0 returns Current unchanged.
    ''' </summary>
    Private Function Adjust(ByVal Current As Integer, ByVal Adjustment As Integer) As Integer
        'TASK: make adjustment to current colour band
        'called by the colour functions in this module
        If Adjustment < 0 Then
            'Adjustment is negative (darken)
            If (Current + Adjustment) < 0 Then
                Return 0
            Else
                Return Current + Adjustment
            End If
        Else
            'Adjustment is positive (lighten)
            If (Current + Adjustment) > 255 Then
                Return 255
            Else
                Return Current + Adjustment
            End If
        End If
    End Function
End Module
End Namespace
