' Gives module-level access to the shared POP3 and SMTP server lists by forwarding each call to
' cPOP3Servers or cSMTPServers. Those globals must be set, as the clsAccounts constructor does,
' before any of these functions are called.
Namespace LibLorbeto.Mail
Public Module modLibMailSubs

	' POP3 Servers
	Public Function POP3Server(ByVal ID As Integer) As clsServer
		POP3Server = cPOP3Servers.Server(ID)
	End Function
	Public Function POP3ServerByTitle(ByVal Title As String) As clsServer
		POP3ServerByTitle = cPOP3Servers.ServerByTitle(Title)
	End Function
	''' <summary>
	''' AddReplace sets the server's ID when it is zero or less.
	''' </summary>
	Public Function AddUpdatePOP3(ByRef cPOP3 As clsServer) As Boolean
		AddUpdatePOP3 = cPOP3Servers.AddReplace(cPOP3)
	End Function
	Public Function DeletePOP3Server(ByVal ID As Integer) As Boolean
		DeletePOP3Server = cPOP3Servers.Delete(ID)
	End Function
	''' <summary>
	''' Returns the live collection, so edits made through it change the shared list directly.
	''' </summary>
	Public Function POP3Servers() As clsCollection(Of clsServer)
		POP3Servers = cPOP3Servers.Servers
	End Function

	' SMTP Servers
	Public Function SMTPServers() As clsCollection(Of clsServer)
		SMTPServers = cSMTPServers.Servers
	End Function
	Public Function SMTPServer(ByVal ID As Integer) As clsServer
		SMTPServer = cSMTPServers.Server(ID)
	End Function
	Public Function SMTPServerByTitle(ByVal Title As String) As clsServer
		SMTPServerByTitle = cSMTPServers.ServerByTitle(Title)
	End Function
	Public Function AddUpdateSMTP(ByRef cSMTP As clsServer) As Boolean
		AddUpdateSMTP = cSMTPServers.AddReplace(cSMTP)
	End Function
	Public Function DeleteSMTPServer(ByVal ID As Integer) As Boolean
		DeleteSMTPServer = cSMTPServers.Delete(ID)
	End Function

End Module
End Namespace
