Imports LibLorbeto.Globals

Namespace LibLorbeto.XMLClasses
    ''' <summary>
    ''' Formats dates as ISO 8601 style text from the "u" pattern. "u" formats the value as given,
    ''' with no conversion to UTC, and the trailing Z is always removed.
    ''' </summary>
    Public Module modDateTime

        ''' <summary>
        ''' converts a datetime into a string in ISO 8601 format YYYY-MM-DD HH:MM:SSZ (Z = zulu (UTC))
        ''' </summary>
        ''' <param name="dDate">input date</param>
        ''' <returns>string in format YYYY-MM-DD HH:MM:SSZ</returns>
        Public Function DateToString(dDate As DateTime) As String
            Dim strOut As String
            'Zulu format (UTC) = YYYY-MM-DD HH:MM:SSZ
            '"u" = YYYY-MM-DD HH:MM:SSZ
            strOut = dDate.ToString("u")
            'take off the zulu value since we don't know the local timezone and the end
            strOut = strOut.Replace("Z", "")
            Try
                ' A value at exactly midnight is treated as date-only. "YYYY-MM-DD HH:MM:SS" is 19
                ' characters, and Remove(10) keeps only the first 10, "YYYY-MM-DD".
                If dDate.TimeOfDay.Ticks = 0 Then
                    strOut = strOut.Remove(10)
                End If
            Catch ex As System.Exception
            End Try
            Return strOut

        End Function


        ''' <summary>
        ''' Converts a datetime into an ISO 8601 format for dates without a time component
        ''' </summary>
        ''' <param name="dDate"></param>
        ''' <returns>string in format YYYY-MM-DD</returns>
        Public Function DateToStringNoTime(dDate As DateTime) As String
            ' Always date-only, whatever the time of day.
            DateToStringNoTime = dDate.ToString("u").Replace("Z", "").Remove(10)
        End Function

        ''' <summary>
        ''' converts a datetime into a ISO 8601 string in format YYYY-MM-DD HH:MM:SS 
        ''' </summary>
        ''' <param name="dDate">input date</param>
        ''' <returns>date in format YYYY-MM-DD HH:MM:SS</returns>
        Public Function DateToStringWithTime(dDate As DateTime) As String
            Dim strOut As String
            'in form YYYY-MM-DD HH:MM:SSZ
            strOut = dDate.ToString("u")
            'take off the zulu value since we don't know the local timezone and the end
            strOut = strOut.Replace("Z", "")
            Return strOut
        End Function

        ''' <summary>
        ''' Substring(11) skips the 10-character date and the space, leaving HH:MM:SS.
        ''' </summary>
        Public Function TimeToString(dDate As DateTime) As String
            'in form "YYYY-MM-DD HH:MM:SSZ"
            Dim strPart As String = dDate.ToString("u")
            'take off the Zulu time, and then take off the date part

            TimeToString = strPart.Replace("Z", "").Substring(11)

        End Function

        ''' <summary>
        ''' Decided from the currency decimal separator, not the number one. Any separator other
        ''' than "." returns True.
        ''' </summary>
        Public Function CommaThousandSeparator() As Boolean
            'true if we are using commas as thousands seperators
            'false if we are using points as thousands seperators
            If Globalization.CultureInfo.CurrentUICulture.NumberFormat.CurrencyDecimalSeparator = "." Then
                Return False
            Else
                Return True
            End If

        End Function

        Public Function DecimalSeparator() As String
            ' Read from CurrentUICulture, not CurrentCulture.
            Return Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator
        End Function


    End Module
End Namespace
