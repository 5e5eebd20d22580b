' Holds a palette of shared colours and helpers that move a colour's red, green and blue channels
' up or down together. MakeContrast and DimOrBrighten choose the direction from the colour's
' brightness, while Darken and Lighten move it the way their names say. All four pass each channel
' through Adjust, which clamps it into 0 to 255 so the resulting Color can always be built. The
' palette entries are public fields, not constants, so an assignment anywhere changes the colour
' for every later reader.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Drawing

Namespace LibLorbeto.cColours
Public Module modColours
    Public BlackInk As System.Drawing.Color = System.Drawing.Color.Black
    ''' <summary>
    ''' Colours built with FromArgb from three channels are fully opaque.
    ''' </summary>
    Public RedInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=255, green:=0, blue:=0)
    Public DarkRedInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=192, green:=0, blue:=0)
    Public BlueInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=0, green:=0, blue:=255)
    Public GreyInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=128, green:=128, blue:=128)
    Public FaintGreyInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=248, green:=248, blue:=248)
    Public LightGreyInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=192, green:=192, blue:=192)
    Public PaleGreyInk As Color = System.Drawing.Color.FromArgb(red:=240, green:=240, blue:=240)
    Public DarkGreyInk As Color = System.Drawing.Color.FromArgb(red:=40, green:=40, blue:=40)
    Public MidBlueInk As Color = System.Drawing.Color.FromArgb(red:=0, green:=204, blue:=238)
    Public TurquoiseInk As Color = System.Drawing.Color.FromArgb(red:=0, green:=170, blue:=221)
    Public PaleOrangeInk As Color = System.Drawing.Color.FromArgb(red:=255, green:=170, blue:=51)
    Public LightRed As Color = System.Drawing.Color.FromArgb(red:=255, green:=140, blue:=140)
    Public PurpleInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=128, green:=0, blue:=128)
    Public LightBlueInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=0, green:=255, blue:=255)
    Public OrangeInk As Color = System.Drawing.Color.FromArgb(red:=255, green:=128, blue:=0)
    Public WhiteInk As System.Drawing.Color = System.Drawing.Color.White
    Public BrownInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=128, green:=64, blue:=0)
    Public GreenInk As Color = System.Drawing.Color.FromArgb(red:=0, green:=176, blue:=0)

    Public DarkGreenInk As Color = System.Drawing.Color.FromArgb(red:=0, green:=128, blue:=0)
    Public PaleGreenInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=128, green:=255, blue:=128)
    ''' <summary>
    ''' Grey100 through Grey0 run from black (0,0,0) to white (255,255,255), with the number falling
    ''' as the channels rise, mostly in steps of about 13.
    ''' </summary>
    Public Grey100 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=0, green:=0, blue:=0)
    Public Grey95 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=8, green:=8, blue:=8)
    Public Grey90 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=24, green:=24, blue:=24)
    Public Grey85 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=37, green:=37, blue:=37)
    Public Grey80 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=50, green:=50, blue:=50)
    Public Grey75 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=63, green:=63, blue:=63)
    Public Grey70 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=77, green:=77, blue:=77)
    Public Grey65 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=90, green:=90, blue:=90)
    Public Grey60 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=103, green:=103, blue:=103)
    Public Grey55 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=115, green:=115, blue:=115)
    Public Grey50 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=128, green:=128, blue:=128)
    Public Grey45 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=141, green:=141, blue:=141)
    Public Grey40 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=154, green:=154, blue:=154)
    Public Grey35 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=167, green:=167, blue:=167)
    Public Grey30 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=180, green:=180, blue:=180)
    Public Grey25 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=193, green:=193, blue:=193)
    Public Grey20 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=206, green:=206, blue:=206)
    Public Grey15 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=218, green:=218, blue:=218)
    Public Grey10 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=230, green:=230, blue:=230)
    Public Grey5 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=242, green:=242, blue:=242)
    Public Grey0 As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=255, green:=255, blue:=255)
    Public YellowInk As Color = System.Drawing.Color.FromArgb(red:=255, green:=255, blue:=0)
    Public DarkYellowInk As Color = System.Drawing.Color.FromArgb(red:=96, green:=96, blue:=0)
    Public PinkInk As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=255, green:=192, blue:=255)
    Public PastelRed As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=255, green:=192, blue:=192)
    Public PastelOrange As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=255, green:=208, blue:=0)
    Public PastelYellow As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=255, green:=255, blue:=192)
    Public PastelGreen As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=192, green:=255, blue:=192)
    Public PastelCyan As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=192, green:=255, blue:=255)
    Public PastelBlue As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=192, green:=192, blue:=255)
    Public PastelPurple As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=255, green:=192, blue:=255)
    Public FaintGreen As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=225, green:=252, blue:=222)
    Public FaintRed As System.Drawing.Color = System.Drawing.Color.FromArgb(red:=255, green:=246, blue:=243)


    ''' <summary>
    ''' GetBrightness gives a lightness from 0 to 1. At 0.5 or above every channel drops by 100, and
    ''' below it every channel rises by 100. For (200,200,200), at about 0.78, the result is
    ''' (100,100,100). For (30,60,90), at (90+30)/2/255, about 0.24, the result is (130,160,190).
    ''' </summary>
    Public Function MakeContrast(C As Color) As Color
        Dim strLocation As String = "cColours.modColours.bMakeContrast"
        Dim Darkness As Single = C.GetBrightness
        Dim AdjustBy As Integer

        Try
            If Darkness >= 0.5 Then
                AdjustBy = -100
            ElseIf Darkness <= 0.5 Then
                AdjustBy = 100
            End If
        Catch ex As Exception
            Return C
        End Try
        Return System.Drawing.Color.FromArgb(Adjust(C.R, AdjustBy), Adjust(C.G, AdjustBy), Adjust(C.B, AdjustBy))
    End Function

    ''' <summary>
    ''' Darkens light colours and brightens dark ones by Adjustment, which is forced to 50 when it
    ''' lies outside 0 to 100. Lightness of 0.75 or more darkens by Adjustment, and 0.5 up to 0.75
    ''' darkens by twice it. Lightness of 0.25 or less brightens by Adjustment, and between 0.25 and
    ''' 0.5 brightens by twice it. With Adjustment 20, mid grey (128,128,128) at about 0.502 becomes
    ''' (88,88,88), and white becomes (235,235,235).
    ''' </summary>
    Public Function DimOrBrighten(C As Color, Adjustment As Integer) As Color
        Dim strLocation As String = "cColours.modColours.bMakeContrast"
        Dim Darkness As Single = C.GetBrightness

        If Adjustment < 0 Or Adjustment > 100 Then
            Adjustment = 50
        End If

        Try
            If Darkness >= 0.75 Then
                Return System.Drawing.Color.FromArgb(Adjust(C.R, -Adjustment), Adjust(C.G, -Adjustment), Adjust(C.B, -Adjustment))
            ElseIf Darkness >= 0.5 Then
                Return System.Drawing.Color.FromArgb(Adjust(C.R, -Adjustment * 2), Adjust(C.G, -Adjustment * 2), Adjust(C.B, -Adjustment * 2))
            ElseIf Darkness <= 0.25 Then
                Return System.Drawing.Color.FromArgb(Adjust(C.R, Adjustment), Adjust(C.G, Adjustment), Adjust(C.B, Adjustment))
            Else
                Return System.Drawing.Color.FromArgb(Adjust(C.R, Adjustment * 2), Adjust(C.G, Adjustment * 2), Adjust(C.B, Adjustment * 2))
            End If
        Catch ex As Exception
            Return C
        End Try
    End Function

    ''' <summary>
    ''' Subtracts Adjustment from each channel with no range check, so a negative value lightens
    ''' instead. Adjust floors each channel at 0, so (10,50,100) darkened by 30 gives (0,20,70).
    ''' </summary>
    Public Function Darken(C As Color, Adjustment As Integer) As Color
        Dim strLocation As String = "cColours.modColours.bMakeContrast"
        Dim Darkness As Single = C.GetBrightness

        Try
            Return System.Drawing.Color.FromArgb(Adjust(C.R, -Adjustment), Adjust(C.G, -Adjustment), Adjust(C.B, -Adjustment))
        Catch ex As Exception
            ' If computing the channels throws, for example an integer overflow from an extreme
            ' Adjustment, the input colour is returned unchanged.
            Return C
        End Try
    End Function

    ''' <summary>
    ''' Adds Adjustment to each channel, and a negative Adjustment darkens. Adjust caps each channel
    ''' at 255, so (240,100,0) lightened by 30 gives (255,130,30).
    ''' </summary>
    Public Function Lighten(C As Color, Adjustment As Integer) As Color
        Dim strLocation As String = "cColours.modColours.bMakeContrast"
        Dim Darkness As Single = C.GetBrightness

        Try
            Return System.Drawing.Color.FromArgb(Adjust(C.R, Adjustment), Adjust(C.G, Adjustment), Adjust(C.B, Adjustment))
        Catch ex As Exception
            Return C
        End Try
    End Function

    ''' <summary>
    ''' Clamps Current plus Adjustment into 0 to 255. A negative Adjustment can only lower the
    ''' value, so that path checks only the floor, while zero or a positive value falls through to
    ''' the ceiling check. Adjust(20, -50) is 0 and Adjust(240, 30) is 255.
    ''' </summary>
    Private Function Adjust(Current As Integer, Adjustment As Integer) As Integer

        If Adjustment < 0 Then
            If Current + Adjustment < 0 Then
                Return 0
            Else
                Return Current + Adjustment
            End If
        End If

        If Current + Adjustment > 255 Then
            Return 255
        Else
            Return Current + Adjustment
        End If

    End Function

End Module
End Namespace
