' Keeps the ordered list of mail accounts, keyed by ID as text, and loads and saves it as
' Accounts.xml in a data folder. The constructor also replaces the shared POP3 and SMTP server
' lists with ones bound to that folder, so it must run before those lists are read; LoadAccounts
' and SaveAccounts handle the servers too. Lookups that find nothing return a fresh placeholder
' with ID -1 rather than Nothing. The First and Next methods walk the stored order, so callers can
' loop until they get ID -1.
Imports System.Text
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.Mail
	Public Class clsAccounts
		Implements System.Collections.IEnumerable

		Private colAccounts As New clsCollection(Of clsAccount)
		Private AccountsFile As String
		Private Const NOT_FOUND As Integer = -1

		Public Sub New(DataPath As String)

            cPOP3Servers = New clsServers(IO.Path.Combine(DataPath, "POP3.xml"))
            cSMTPServers = New clsServers(IO.Path.Combine(DataPath, "SMTP.xml"))
            AccountsFile = IO.Path.Combine(DataPath, "Accounts.xml")

        End Sub
		Public Function FirstActiveID() As Integer
			FirstActiveID = Me.FirstActiveAccount.ID
		End Function
		Public Function NextActiveID(ByRef StartID As Integer) As Integer
			NextActiveID = Me.NextActiveAccount(StartID).ID
		End Function
		Public Function FirstAccount() As clsAccount
			If colAccounts.Count > 0 Then
				FirstAccount = colAccounts.Item(1)
			Else
				Return Me.BlankAccount
			End If
		End Function
		Public Function FirstActiveAccount() As clsAccount
			FirstActiveAccount = Me.ActiveAccount(1)
		End Function
		''' <summary>
		''' Steps through all accounts in order: an ID of zero or less gives the first account, and
		''' the last account or an unknown ID gives the placeholder with ID -1.
		''' </summary>
		Public Function NextAccount(ByVal CurrentID As Integer) As clsAccount

			NextAccount = Me.BlankAccount
			If CurrentID <= 0 Then
				If colAccounts.Count > 0 Then
					NextAccount = colAccounts.Item(1)
				End If
			Else
				For i = 1 To colAccounts.Count
					If colAccounts.Item(i).ID = CurrentID Then
						If i < colAccounts.Count Then
							NextAccount = colAccounts.Item(i + 1)
						End If
						Exit For
					End If
				Next i
			End If

		End Function
		''' <summary>
		''' An unknown CurrentID gives index -1, so the scan starts at 0, which ActiveAccount raises
		''' to 1. Example: IDs 7, 12 and 30 sit at indices 1 to 3, with CheckAcc set on 7 and 30.
		''' CurrentID 12 gives index 2, and the scan from 3 returns 30. CurrentID 30 scans from 4,
		''' past the end, and returns ID -1.
		''' </summary>
		Public Function NextActiveAccount(ByVal CurrentID As Integer) As clsAccount
			Dim Idx As Integer

			Idx = Me.IndexFromID(CurrentID)
			NextActiveAccount = Me.ActiveAccount(Idx + 1)

		End Function
		Public Function IndexFromID(ByVal CurrentID As Integer) As Integer
			IndexFromID = NOT_FOUND
			For i = 1 To colAccounts.Count
				If colAccounts.Item(i).ID = CurrentID Then
					IndexFromID = i
					Exit For
				End If
			Next i
		End Function
		''' <summary>
		''' Indices below 1 count as 1; past Count the scan is skipped and the placeholder is
		''' returned.
		''' </summary>
		Private Function ActiveAccount(ByVal StartingIndex As Integer) As clsAccount
			Dim nextActive As clsAccount

            ActiveAccount = Me.BlankAccount
            If StartingIndex <= 0 Then
				StartingIndex = 1
			End If
			If StartingIndex <= colAccounts.Count Then
				For i = StartingIndex To colAccounts.Count
                    nextActive = colAccounts.Item(i)
                    If nextActive.CheckAcc Then
                        Return nextActive
                    End If
                Next i
			End If
		End Function
		Public ReadOnly Property CurrentAccountsFile() As String
			Get
				CurrentAccountsFile = AccountsFile
			End Get
		End Property
        Public Sub Clear()
            colAccounts.Clear()
        End Sub
        Public Function Contains(ByVal ID As String) As Boolean
            Contains = colAccounts.Contains(ID)
        End Function

        Public Function LoadAccounts() As Boolean

            Const ACCOUNT_ARRAY_MAXSIZE As Integer = 1

            Dim bResult As Boolean = False

            ' Load the Servers
            cPOP3Servers.LoadServers()
            cSMTPServers.LoadServers()

            ' Load the Accounts
            Try

                ' The list is emptied before reading, so an exception or a failed add part-way
                ' leaves only the accounts read so far.
                Me.Clear()
                Dim cAccount As clsAccount, strFileContents As String = ""

                Dim strArray(ACCOUNT_ARRAY_MAXSIZE) As String
                cFile.ReadUnicodeForced(Me.AccountsFile, strFileContents)
                cXML.ExtractXMLArray(strFileContents, "<Accounts>", "</Accounts>", "</Account>", strArray)
                For i = 0 To strArray.Length - 1
                    ' Text comparison makes the tag check ignore case; fragments without the tag
                    ' are skipped.
                    If Instr(1, strArray(i), "<Account>", CompareMethod.Text) > 0 Then
                        cAccount = New clsAccount
                        cAccount.CreateFromXML(strArray(i))
                        If Not AddReplace(cAccount) Then
                            bResult = False
                            cLog.AddAction("Unable to add Account " & cAccount.Title & " to project.")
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
		Public Function SaveAccounts() As Boolean

			Dim sbData As StringBuilder, bResult As Boolean = False
			Dim cAccount As clsAccount

			Try
				sbData = New StringBuilder
				sbData.AppendLine("<Accounts>")
				For Each cAccount In colAccounts
					sbData.AppendLine(cAccount.DataAsXML)
				Next
				sbData.AppendLine("</Accounts>")
				' Servers are saved only after the accounts file is written; an exception in
				' either step is logged and gives False.
				cFile.WriteUnicodeForced(Me.AccountsFile, sbData.ToString)

                ' Save the Servers
                cPOP3Servers.SaveServers()
                cSMTPServers.SaveServers()

                bResult = True
			Catch ex As Exception
				cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod())
			End Try

			Return bResult

		End Function
		Public Function Count() As Integer
			Return colAccounts.Count
		End Function
		''' <summary>
		''' An unknown ID returns a new placeholder that is not stored in the list, so changes to it
		''' are lost unless it is passed to AddReplace.
		''' </summary>
		Default Public ReadOnly Property Account(ByVal ID As Integer) As clsAccount
			Get
				Dim strID As String

				strID = CStr(ID)
				If colAccounts.Contains(strID) Then
					Account = colAccounts.Item(strID)
				Else
					Account = Me.BlankAccount
				End If

			End Get
		End Property
		Public Function AddReplace(ByRef cAccount As clsAccount) As Boolean

			Dim bResult As Boolean = False, intNextID As Integer
			Dim strID As String

			Try

				' IDs of zero or less, such as the -1 left by Clear, get a generated one; an entry
				' already holding the ID is removed first, so the call replaces rather than
				' duplicates.
				If cAccount.ID <= 0 Then
					intNextID = GenID()
					cAccount.ID = intNextID
				End If
				strID = CStr(cAccount.ID)
				If colAccounts.Contains(strID) Then
					colAccounts.Remove(strID)
				End If
				colAccounts.Add(cAccount, strID)
				bResult = True

			Catch ex As Exception
				cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod())
			End Try

			Return bResult

		End Function
		Public Sub Delete(ByVal ID As Integer)

			Dim strID As String

			strID = CStr(ID)
			If colAccounts.Contains(strID) Then
				colAccounts.Remove(strID)
			End If

		End Sub
		Public Function AccountByTitle(ByVal Title As String) As clsAccount

			Dim bFoundIt As Boolean = False

			' The match ignores case; when none is found the result is a new account with ID -1
			' and an empty title, unlike the "Unknown Account" placeholder that other lookups
			' return.
			AccountByTitle = New clsAccount
			For Each cAccount As clsAccount In colAccounts
				If cAccount.Title.ToLower = Title.ToLower Then
					AccountByTitle = cAccount
					bFoundIt = True
					Exit For
				End If
			Next
			If Not bFoundIt Then
				AccountByTitle.ID = -1
			End If
		End Function
		Private Function GenID() As Integer
			Dim intGenID As Integer, strID As String
			Dim rndNumber As New Random

			Do
				' Random.Next excludes its upper bound, so generated IDs run from 1 to 98.
				intGenID = rndNumber.Next(1, 99)
				strID = Str(intGenID)
			Loop While colAccounts.Contains(strID)

			GenID = intGenID
		End Function

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            GetEnumerator = colAccounts.GetEnumerator
        End Function
		Private ReadOnly Property BlankAccount() As clsAccount
			Get

				BlankAccount = New clsAccount
				BlankAccount.ID = -1
				BlankAccount.Title = "Unknown Account"

			End Get
		End Property

		Public Sub MoveToTop(ByVal ID As String)

			' With fewer than two accounts there is nothing to reorder; an unknown ID shows up as
			' the placeholder's ID of -1.
			If colAccounts.Count > 1 Then

				Dim cThisOne As clsAccount

				cThisOne = Me.Account(ID)

				If cThisOne.ID <> -1 Then

					colAccounts.Remove(ID)
					colAccounts.Add(cThisOne, ID, 1)

				End If

			End If

		End Sub
		Public Sub MoveToBottom(ByVal ID As String)

			If colAccounts.Count > 1 Then

				Dim cThisOne As clsAccount

				cThisOne = Me.Account(ID)

				If cThisOne.ID <> -1 Then

					colAccounts.Remove(ID)
					colAccounts.Add(cThisOne, ID)

				End If

			End If

		End Sub
	End Class
End Namespace
