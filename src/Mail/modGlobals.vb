' Module-level holders for two server collections, one POP3 and one SMTP.
Namespace LibLorbeto.Mail
Public Module modGlobals

    Public cPOP3Servers As clsServers
    Public cSMTPServers As clsServers

End Module
End Namespace
