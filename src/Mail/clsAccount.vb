' Holds one mail account's settings and converts them to and from an <Account> XML fragment.
' CreateFromXML resets every field with Clear and then fills each one from its element. DataAsXML
' writes the same element names, so a saved account reads back with the same values. POPID and
' SMTPID are keys into the shared cPOP3Servers and cSMTPServers lists, which the two server
' properties look up on each read.
Imports LibLorbeto.Globals

Namespace LibLorbeto.Mail
    Public Class clsAccount

        ''' <summary>
        ''' -1 marks an account that has no ID yet; clsAccounts.AddReplace assigns a generated ID to
        ''' any account whose ID is zero or less.
        ''' </summary>
        Public ID As Integer = -1
        Public POPID As Integer
        Public SMTPID As Integer
        Private mvarTitle As String = ""
        Public ReturnAddress As String = "", DisplayName As String = ""
        Public CheckAcc As Boolean, StopAtLast As Boolean

        Public Property Title() As String
            Get
                Title = mvarTitle
            End Get
            Set(ByVal RHS As String)
                mvarTitle = RHS
            End Set
        End Property
        Public ReadOnly Property POP3Server() As clsServer
            Get
                ' The lookup runs on every read, so a changed POPID takes effect at once; an ID
                ' missing from the list yields the server list's placeholder titled "Unknown"
                ' rather than Nothing.
                POP3Server = cPOP3Servers.Server(POPID)
            End Get
        End Property
        Public ReadOnly Property SMTPServer() As clsServer
            Get
                SMTPServer = cSMTPServers.Server(SMTPID)
            End Get
        End Property

        Public Sub Clear()
            ID = -1
            POPID = -1
            SMTPID = -1
            Title = ""
            ReturnAddress = ""
            DisplayName = ""
            CheckAcc = False
            StopAtLast = False
        End Sub
        ''' <summary>
        ''' Always returns True; it reports no parse failure.
        ''' </summary>
        Public Function CreateFromXML(XMLData As String) As Boolean

            Call Clear()
            ID = cXML.ExtractInt(XMLData, "<ID>", "</ID>")
            POPID = cXML.ExtractInt(XMLData, "<POPID>", "</POPID>")
            SMTPID = cXML.ExtractInt(XMLData, "<SMTPID>", "</SMTPID>")
            Title = cXML.ExtractString(XMLData, "<Title>", "</Title>")
            ReturnAddress = cXML.ExtractString(XMLData, "<ReturnAddress>", "</ReturnAddress>")
            DisplayName = cXML.ExtractString(XMLData, "<DisplayName>", "</DisplayName>")
            CheckAcc = cXML.ExtractBool(XMLData, "<CheckAcc>", "</CheckAcc>")
            StopAtLast = cXML.ExtractBool(XMLData, "<StopAtLast>", "</StopAtLast>")

            Return True

        End Function

        Public Function DataAsXML() As String

            Dim strTemp As String
            Dim sbText As New System.Text.StringBuilder

            ' clsAccounts.LoadAccounts searches for this <Account> wrapper to recognise an account
            ' fragment; the closing tag gets no line break because SaveAccounts adds one.
            sbText.AppendLine(vbTab & "<Account>")

            strTemp = vbTab & vbTab & cXML.EncloseInt(ID, "<ID>", "</ID>")
            sbText.AppendLine(strTemp)
            strTemp = vbTab & vbTab & cXML.EncloseInt(POPID, "<POPID>", "</POPID>")
            sbText.AppendLine(strTemp)
            strTemp = vbTab & vbTab & cXML.EncloseInt(SMTPID, "<SMTPID>", "</SMTPID>")
            sbText.AppendLine(strTemp)
            strTemp = vbTab & vbTab & cXML.EncloseString(Title, "<Title>", "</Title>")
            sbText.AppendLine(strTemp)
            strTemp = vbTab & vbTab & cXML.EncloseString(ReturnAddress, "<ReturnAddress>", "</ReturnAddress>")
            sbText.AppendLine(strTemp)
            strTemp = vbTab & vbTab & cXML.EncloseString(DisplayName, "<DisplayName>", "</DisplayName>")
            sbText.AppendLine(strTemp)
            strTemp = vbTab & vbTab & cXML.EncloseBool(CheckAcc, "<CheckAcc>", "</CheckAcc>")
            sbText.AppendLine(strTemp)
            strTemp = vbTab & vbTab & cXML.EncloseBool(StopAtLast, "<StopAtLast>", "</StopAtLast>")
            sbText.AppendLine(strTemp)

            sbText.Append(vbTab & "</Account>")

            Return sbText.ToString

        End Function
    End Class
End Namespace
