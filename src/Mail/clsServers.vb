' Keeps a list of mail servers keyed by their ID as text, and loads and saves it as the XML file
' named at construction. clsAccounts creates two instances, cPOP3Servers and cSMTPServers, which
' accounts and modLibMailSubs then read. Lookups by ID or title return a new, unsaved clsServer
' when nothing matches: Server gives one titled "Unknown" with ID 0, and ServerByTitle gives one
' with ID -1.
Imports System.Text
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.Mail
	Public Class clsServers
		Implements System.Collections.IEnumerable

		Private colServers As New clsCollection(Of clsServer)
		Private ServersFile As String

		''' <summary>
		''' Returns the live collection itself, so changes made through it bypass AddReplace and its
		''' ID generation.
		''' </summary>
		Public ReadOnly Property Servers() As clsCollection(Of clsServer)
			Get
				Servers = colServers
			End Get
		End Property
		Public ReadOnly Property CurrentServersFile() As String
			Get
				CurrentServersFile = ServersFile
			End Get
		End Property

        Public Sub New(Filename As String)

            ServersFile = Filename

        End Sub

        Public Sub Clear()
			colServers.Clear()
		End Sub
        Public Function Contains(ByVal ID As String) As Boolean
            Contains = colServers.Contains(ID)
        End Function

        Public Function LoadServers() As Boolean

            Const SERVER_ARRAY_MAXSIZE As Integer = 1

            Dim bResult As Boolean = False
            Dim cServer As clsServer

            Try
                ' The list is emptied before reading, so a failure part-way leaves a partial list.
                Me.Clear()
                Dim strFileContents As String = ""
                Dim strArray(SERVER_ARRAY_MAXSIZE) As String
                cFile.ReadUnicodeForced(Me.ServersFile, strFileContents)
                cXML.ExtractXMLArray(strFileContents, "<SERVERS>", "</SERVERS>", "</SERVER>", strArray)
                For i = 0 To strArray.Length - 1
                    ' InStr with text comparison ignores case, so the <Server> fragments written
                    ' by clsServer.DataAsXML match this <SERVER> test.
                    If Instr(1, strArray(i), "<SERVER>", CompareMethod.Text) > 0 Then
                        cServer = New clsServer
                        cServer.CreateFromXML(strArray(i))
                        ' A server without a title is shown by its address.
                        If cServer.Title.Trim = "" Then
                            cServer.Title = cServer.Address
                        End If
                        If Not AddReplace(cServer) Then
                            bResult = False
                            cLog.AddAction("Unable to add Server " & cServer.Title & " to project.")
                            Exit Try
                        End If
                    End If
                Next i
                bResult = True
                strArray = Nothing
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try

            Return bResult

        End Function
        Public Function SaveServers() As Boolean

            Dim bResult As Boolean = False, sbData As StringBuilder

            Try

                sbData = New StringBuilder
                sbData.AppendLine(vbTab & "<SERVERS>")
                For i As Integer = colServers.FirstIndex To colServers.LastIndex
                    sbData.AppendLine(colServers.Item(i).DataAsXML)
                Next
                sbData.AppendLine(vbTab & "</SERVERS>")
                ' The data is written to the file given to the constructor; any exception is
                ' logged and gives False.
                cFile.WriteUnicodeForced(ServersFile, sbData.ToString)
                bResult = True

            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try

            Return bResult

        End Function
        Default Public ReadOnly Property Server(ByVal ID As Integer) As clsServer
            Get
                Dim strID As String

                strID = CStr(ID)
                If colServers.Contains(strID) Then
                    Server = colServers.Item(strID)
                Else
                    Server = New clsServer
                    Server.Title = "Unknown"
                End If
                Exit Property
            End Get
        End Property
		''' <summary>
		''' IDs of zero or less, such as the 0 a new clsServer starts with, get a generated one; an
		''' entry already holding the ID is removed first, so the call replaces rather than
		''' duplicates.
		''' </summary>
		Public Function AddReplace(ByRef cServer As clsServer) As Boolean

			Dim bResult As Boolean = False
			Dim strID As String

			Try
				If cServer.ID <= 0 Then
					cServer.ID = GenID()
				End If
				strID = CStr(cServer.ID)
				If colServers.Contains(strID) Then
					colServers.Remove(strID)
				End If
				colServers.Add(cServer, strID)
				bResult = True

			Catch ex As Exception
				cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod())
			End Try

			Return bResult

		End Function
		''' <summary>
		''' Returns True whether or not the ID was present.
		''' </summary>
		Public Function Delete(ByVal ID As Integer) As Boolean

			Dim strID As String

			strID = CStr(ID)
			If colServers.Contains(strID) Then
				colServers.Remove(strID)
			End If

			Return True

		End Function
		''' <summary>
		''' Compares titles ignoring case and returns the first match in collection order.
		''' </summary>
		Public Function ServerByTitle(ByVal Title As String) As clsServer

			Dim bFoundIt As Boolean = False

			ServerByTitle = New clsServer
			For i As Integer = colServers.FirstIndex To colServers.LastIndex
				Dim cServer As clsServer = colServers.Item(i)
				If cServer.Title.ToLower = Title.ToLower Then
					ServerByTitle = cServer
					bFoundIt = True
					Exit For
				End If
			Next
			If Not bFoundIt Then
				ServerByTitle.ID = -1
			End If
		End Function
		Private Function GenID() As Integer
			Dim intGenID As Integer, strID As String
			Dim rndNumber As New Random

			Do
				' Random.Next excludes its upper bound, so IDs run from 1 to 499; the loop draws
				' again until the text key is unused.
				intGenID = rndNumber.Next(1, 500)
				strID = Format(intGenID)
			Loop While colServers.Contains(strID)

			GenID = intGenID
		End Function

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            GetEnumerator = colServers.GetEnumerator
        End Function

    End Class
End Namespace
