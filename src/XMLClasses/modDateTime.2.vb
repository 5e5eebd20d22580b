#Region "IMPORTS"

Imports System.Globalization
Imports System.Reflection

#End Region

Namespace LibLorbeto.XMLClasses
Public Module modDateTime

#Region "PUBLIC FUNCTIONS"

    ''' <summary>Uses .ToString("u") and removes double quotes. Removes seconds if date only</summary>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Function DateToString(ByVal dDate As Date) As String

        ' Format "u" gives "yyyy-MM-dd HH:mm:ssZ" without converting the time zone; dropping the Z
        ' leaves "yyyy-MM-dd HH:mm:ss".
        Dim strDate As String = dDate.ToString("u").Replace("Z", "")
        Try
            ' Zero ticks means exactly midnight, so a real midnight time is also written as a date
            ' only.
            If dDate.TimeOfDay.Ticks = 0 Then
                ' Keeps the first 10 characters, the "yyyy-MM-dd" part.
                strDate = strDate.Remove(10)
            End If
        Catch ex As Exception

        End Try

        Return strDate

    End Function

    ''' <summary>
    ''' Uses .ToString("u") and removes double quotes and removes time from string
    ''' </summary>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Function DateToStringNoTime(ByVal dDate As Date) As String

        Return dDate.ToString("u").Replace("Z", "").Remove(10)

    End Function

    ''' <summary>
    ''' Uses .ToString("u") and removes double quotes and removes time from string
    ''' </summary>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Function DateToStringWithTime(ByVal dDate As Date) As String

        Return dDate.ToString("u").Replace("Z", "")

    End Function

    ''' <summary>
    ''' Returns time portion of date variable with return format of "00:00:00". Returns an empty string if errors.
    ''' </summary>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Function TimeToString(ByVal dDate As Date) As String

        ' Skips the 10-character date and the space, leaving "HH:mm:ss".
        Return dDate.ToString("u").Replace("Z", "").Substring(11)

    End Function

    Public Function CommaThousandSeparator() As Boolean
        ' Any currency decimal separator other than "." in the UI culture counts as comma style.
        If CultureInfo.CurrentUICulture.NumberFormat.CurrencyDecimalSeparator = "." Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function DecimalSeparator() As String
        Return CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator
    End Function

#End Region

End Module
End Namespace
