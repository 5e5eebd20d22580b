Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.Compat
Imports System.Text

Namespace LibLorbeto
Public Class clsEncrypt


    Public Function EncryptThenWrap(ByVal StringToEncrypt As String) As String
        Try
            EncryptThenWrap = SafeWrap(EncryptVB6(StringToEncrypt))
        Catch ex As Exception
            EncryptThenWrap = ""
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    Public Function EncryptThenWrapW(ByVal StringToEncrypt As String) As String
        EncryptThenWrapW = SafeWrapW(EncryptW(StringToEncrypt))
    End Function


    Public Function EncryptVB6(ByVal StringToEnCrypt As String) As String
        Dim sTmp As New Text.StringBuilder
        Dim T As Integer
        '... Check every character for illegal characters

        Try
            StringToEnCrypt = Web.HttpUtility.HtmlEncode(StringToEnCrypt)
            For T = 0 To StringToEnCrypt.Length - 1
                sTmp.Append(ChrW(AscW(StringToEnCrypt.Substring(T, 1)) + 100))
            Next

            '' ... Try next line with Chr... it will help to avoid translation issues!
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        Return sTmp.ToString
    End Function

    Public Function EncryptW(ByVal StringToEnCrypt As String) As String
        Dim sTmp As New Text.StringBuilder
        Dim T As Integer
        Dim ThisChar As Char
        '... Check every character for illegal characters

        Try
            StringToEnCrypt = Web.HttpUtility.HtmlEncode(StringToEnCrypt)
            For T = 0 To StringToEnCrypt.Length - 1
                ThisChar = StringToEnCrypt(T)
                sTmp.Append(CompatStd.Format(AscW(ThisChar), "00000"))
            Next

            '' ... Try next line with Chr... it will help to avoid translation issues!
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        Return sTmp.ToString
    End Function

    Private Function SafeWrap(ByVal EncryptedString As String) As String
        Dim T As Integer
        Dim sTmp As New Text.StringBuilder

        Try
            For T = 0 To EncryptedString.Length - 1

                sTmp.Append("<" & AscW(EncryptedString.Substring(T, 1)) & ">")

            Next

        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        Return sTmp.ToString
    End Function

    Private Function SafeWrapW(ByVal EncryptedString As String) As String
        Dim T As Integer
        Dim ThisChar As Char
        Dim sTmp As New Text.StringBuilder

        Try
            For T = 0 To EncryptedString.Length - 1
                ThisChar = EncryptedString(T)
                sTmp.Append("<" & AscW(ThisChar) & ">")

            Next

        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        Return sTmp.ToString
    End Function
    Public Function CryptStringWithXOR(ByVal Ascii As Boolean, ByVal strSource As String, ByVal strPassword As String) As String
        If Ascii Then
            CryptStringWithXOR = CryptStringWithXOR(strSource, strPassword)
        Else
            CryptStringWithXOR = CryptStringWithXORW(strSource, strPassword)
        End If
    End Function
    Public Function CryptStringWithXOR(ByVal strSource As String, ByVal strPassword As String) As String
        Dim int As Integer
        '... We don't convert this to a VB.net int cause we are working with mod
        '... Please note that the loopcounter should be included INTO the CompatStd.Asc
        '... and CompatStd.Chr. If you're not sure try to set
        '... this lines with ASC AND Chr methods!
        '... PW XOR A PW XOR PW = A :)
        Dim loopCounterForPW As Integer
        Dim NewChar As Integer
        Dim sTmp As New Text.StringBuilder

        Try
            For int = 0 To strSource.Length - 1
                loopCounterForPW = loopCounterForPW - 1
                If loopCounterForPW < 0 Then loopCounterForPW = strPassword.Length() - 1
                NewChar = AscW(strSource.Substring(int, 1)) Xor AscW(strPassword.Substring(loopCounterForPW, 1))
                sTmp.Append(ChrW(NewChar))
            Next
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        CryptStringWithXOR = sTmp.ToString
    End Function

    Public Function CryptStringWithXORW(ByVal strSource As String, ByVal strPassword As String) As String
        Dim int As Integer
        '... We don't convert this to a VB.net int cause we are working with mod
        '... Please note that the loopcounter should be included INTO the CompatStd.Asc
        '... and CompatStd.Chr. If you're not sure try to set
        '... this lines with ASC AND Chr methods!
        '... PW XOR A PW XOR PW = A :)
        Dim loopCounterForPW As Integer
        Dim PWByteAScii As Integer
        Dim NewChar As Integer
        Dim SourceByteAscii As Integer
        Dim MySB As New Text.StringBuilder

        Try

            '... Loop through the character positions and XOR
            For int = 0 To strSource.Length() - 1

                'Loop through the password
                loopCounterForPW = loopCounterForPW - 1
                If loopCounterForPW < 1 Then loopCounterForPW = strPassword.Length()

                SourceByteAscii = AscW(strSource.Chars(int))
                PWByteAScii = AscW(strPassword.Chars(loopCounterForPW - 1))
                NewChar = SourceByteAscii Xor PWByteAScii

                'Record the new character in the encrypted string
                MySB.Append(ChrW(NewChar))
            Next int

        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        CryptStringWithXORW = MySB.ToString

    End Function

End Class
End Namespace
