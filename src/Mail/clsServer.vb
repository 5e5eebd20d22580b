' Holds one POP3 or SMTP server's connection settings and converts them to and from a <Server> XML
' fragment. CreateFromXML clears the fields and fills them from the elements that DataAsXML
' writes. DataAsXML encrypts the user name and password with cEncrypt, and CreateFromXML decrypts
' them with cDecrypt. The constructors that take an address and port set only the connection
' fields and leave the title and credentials empty.
Imports LibLorbeto.Globals

Namespace LibLorbeto.Mail
    Public Class clsServer

        Public ID As Integer = 0
        Private mvarTitle As String = ""
        Public Address As String = ""
        Public Port As Integer = 0
        Public Username As String = "", Password As String = ""
        Public AuthorisationRqd As Boolean, SSLRqd As Boolean
        Public DeleteOnRetrieve As Boolean, StopAtLast As Boolean

        Public Sub New()
        End Sub

		Public Property Title() As String
			Get
				Title = mvarTitle
			End Get
			Set(ByVal RHS As String)
				mvarTitle = RHS
			End Set
		End Property
		''' <summary>
		''' Example: title "Mail" with user "user1" gives "Mail (user1)"; a user name that is blank
		''' after trimming gives the title alone.
		''' </summary>
		Public ReadOnly Property TitleAndUser() As String
			Get
				If Me.Username.Trim = "" Then
					TitleAndUser = mvarTitle
				Else
					TitleAndUser = mvarTitle & " (" & Me.Username & ")"
				End If
			End Get
		End Property
		Private Sub Clear()
			DeleteOnRetrieve = False
			ID = 0
			Title = ""
			Address = ""
			Port = 0
			Username = ""
			Password = ""
			AuthorisationRqd = False
			SSLRqd = False
		End Sub
		Public Sub New(ByVal strAddress As String, ByVal intPort As Integer)
			Address = strAddress
			Port = intPort
			AuthorisationRqd = False
			SSLRqd = False
		End Sub
		Public Sub New(ByVal strAddress As String, ByVal intPort As Integer, ByVal bAuthorisation As Boolean)

			' Initialize server
			Address = strAddress
			Port = intPort
			AuthorisationRqd = bAuthorisation
			SSLRqd = False

		End Sub
		Public Sub New(ByVal strAddress As String, ByVal intPort As Integer, ByVal bAuthorisation As Boolean, ByVal UsesSSL As Boolean)
			Address = strAddress
			Port = intPort
			AuthorisationRqd = bAuthorisation
			SSLRqd = UsesSSL
		End Sub

		''' <summary>
		''' Returns False, after logging, only when an extraction or decryption throws; fields set
		''' before the exception keep their values.
		''' </summary>
		Public Function CreateFromXML(XMLData As String) As Boolean

			CreateFromXML = False

			Call Clear()
			Try

				Address = cXML.ExtractString(XMLData, "<Address>", "</Address>")
				Title = cXML.ExtractString(XMLData, "<Title>", "</Title>")
				Port = cXML.ExtractInt(XMLData, "<Port>", "</Port>")
				ID = cXML.ExtractInt(XMLData, "<ID>", "</ID>")
				AuthorisationRqd = cXML.ExtractBool(XMLData, "<AuthorisationRqd>", "</AuthorisationRqd>")
				DeleteOnRetrieve = cXML.ExtractBool(XMLData, "<DeleteOnRetrieve>", "</DeleteOnRetrieve>")
				StopAtLast = cXML.ExtractBool(XMLData, "<StopAtLast>", "</StopAtLast>")
				SSLRqd = cXML.ExtractBool(XMLData, "<SSLRqd>", "</SSLRqd>")

				Me.Username = cDecrypt.DecryptWithUnwrap(cXML.ExtractString(XMLData, "<Username>", "</Username>"))
				' The password is read from <PasswordV2> with the W decryption; if that yields an
				' empty string, the <Password> element is decoded with the plain variant instead,
				' so a fragment carrying only <Password> still loads.
				Me.Password = cDecrypt.DecryptWithUnwrapW(cXML.ExtractString(XMLData, "<PasswordV2>", "</PasswordV2>"))
				If Me.Password = "" Then
					Me.Password = cDecrypt.DecryptWithUnwrap(cXML.ExtractString(XMLData, "<Password>", "</Password>"))
				End If

				CreateFromXML = True

			Catch ex As Exception
				cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod())
			End Try

		End Function
		Public Function DataAsXML() As String

			Dim sbText As New System.Text.StringBuilder

			' clsServers.LoadServers looks for this <Server> wrapper, using a case-insensitive
			' check against <SERVER>.
			sbText.AppendLine(vbTab & "<Server>")
			Try
				Dim strTemp As String

				strTemp = vbTab & vbTab & cXML.EncloseInt(ID, "<ID>", "</ID>")
				sbText.AppendLine(strTemp)
				strTemp = vbTab & vbTab & cXML.EncloseString(Address, "<Address>", "</Address>")
				sbText.AppendLine(strTemp)
				strTemp = vbTab & vbTab & cXML.EncloseString(Title, "<Title>", "</Title>")
				sbText.AppendLine(strTemp)
				strTemp = vbTab & vbTab & cXML.EncloseInt(Port, "<Port>", "</Port>")
				sbText.AppendLine(strTemp)
				strTemp = vbTab & vbTab & cXML.EncloseBool(AuthorisationRqd, "<AuthorisationRqd>", "</AuthorisationRqd>")
				sbText.AppendLine(strTemp)
				strTemp = vbTab & vbTab & cXML.EncloseBool(DeleteOnRetrieve, "<DeleteOnRetrieve>", "</DeleteOnRetrieve>")
				sbText.AppendLine(strTemp)
				strTemp = vbTab & vbTab & cXML.EncloseBool(StopAtLast, "<StopAtLast>", "</StopAtLast>")
				sbText.AppendLine(strTemp)
				strTemp = vbTab & vbTab & cXML.EncloseBool(SSLRqd, "<SSLRqd>", "</SSLRqd>")
				sbText.AppendLine(strTemp)
				' The credentials have their own Try, so an encryption failure is logged and drops
				' only the credential elements not yet written, while the other fields are kept.
				Try
					strTemp = vbTab & vbTab & cXML.EncloseString(cEncrypt.EncryptThenWrap(Me.Username), "<Username>", "</Username>")
					sbText.AppendLine(strTemp)
					' Only <PasswordV2> is written, so saving turns a fragment that held only the
					' <Password> element into the PasswordV2 form.
					strTemp = vbTab & vbTab & cXML.EncloseString(cEncrypt.EncryptThenWrapW(Me.Password), "<PasswordV2>", "</PasswordV2>")
					sbText.AppendLine(strTemp)
				Catch ex As Exception
					cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod())
				End Try

			Catch ex As Exception
				cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod())
			End Try

			' The closing tag has no line break; SaveServers adds one per server.
			sbText.Append(vbTab & "</Server>")
			Return sbText.ToString

		End Function
	End Class
End Namespace
