' Keeps a database of records held in colObjects from the clsGenericBase base class, and saves and
' loads it as one XML block. Writing runs Save, then DataAsXML, then WriteXML, which appends each
' record's DataAsXML inside the database's tags. Reading runs Load, then CreateFromXML, which
' clears and then calls UpdateFromXML; that method builds each record from its chunk and hands it
' to the base class's Added. RemoveByName and ContainsName find records by title through
' IDByTitle, where -1 means no match.
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Namespace LibLorbeto
Partial Public Class clsBaseDB(Of t As {New, clsBaseExtendedIFace})
    Inherits XMLClasses.clsGenericBase(Of t)
    Public RecordName As String = ""
    Private mvarOpenTag As String = ""
    Private mvarCloseTag As String = ""
    Public ObjectName As String = "NAMEHERE"

    Sub New(DBName As String)
        ObjectName = DBName
        mvarOpenTag = cXML.CreateOpenTag(ObjectName)
        mvarCloseTag = cXML.CreateCloseTag(ObjectName)
        ' A blank record is created only to read the tag name its records use.
        Dim A As New t
        RecordName = A.ObjectName
    End Sub
    Public ReadOnly Property OpenTag As String
        Get
            Return (mvarOpenTag)
        End Get
    End Property
    Public ReadOnly Property CloseTag As String
        Get
            Return (mvarCloseTag)
        End Get
    End Property
    Public Function WriteXML(SBP As System.Text.StringBuilder) As Boolean
        Dim x As Integer
        Dim [cObj] As t
        WriteXML = True
        Try
            SBP.AppendLine(vbTab & OpenTag)
            For x = colObjects.FirstIndex To colObjects.LastIndex
                [cObj] = colObjects.Item(x)
                SBP.AppendLine([cObj].DataAsXML)
            Next

            SBP.AppendLine(vbTab & CloseTag)
        Catch ex As Exception
            WriteXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    ''' <summary>
    ''' FirstIndex and LastIndex pass through to colObjects, so callers can walk the same index
    ''' range WriteXML uses.
    ''' </summary>
    Public ReadOnly Property FirstIndex As Integer
        Get
            Return colObjects.FirstIndex
        End Get
    End Property
    Public ReadOnly Property LastIndex As Integer
        Get
            Return colObjects.LastIndex
        End Get
    End Property
    Public Overridable Function DataAsXML() As String
        Dim SBP As New System.Text.StringBuilder
        If WriteXML(SBP) Then
            Return (SBP.ToString)
        End If
        Return ""
    End Function
    Public Function CreateFromXML(XMLData As String, RecordName As String) As Boolean
        Clear()
        CreateFromXML = UpdateFromXML(XMLData, RecordName)
    End Function
    Public Sub RemoveByName(VarName As String)
        Dim i As Integer
        i = IDByTitle(VarName, False)
        If i <> -1 Then
            ' The id found by title is removed using its text form as the key.
            colObjects.Remove(i.ToString)
        End If
    End Sub
    Public Function ContainsName(VarName As String) As Boolean
        If IDByTitle(VarName, False) <> -1 Then
            ContainsName = True
        Else
            ContainsName = False
        End If
    End Function
    Public Function UpdateFromXML(XMLData As String, RecordName As String) As Boolean
        UpdateFromXML = True
        Try

            Dim [cObj] As t
            Dim i As Integer
            Dim EndTag As String, InnerTag As String
            EndTag = cXML.CreateCloseTag(RecordName)
            InnerTag = cXML.CreateOpenTag(RecordName)
            ' SA starts with one element and is then filled by ExtractXMLArray.
            Dim SA(0) As String
            cXML.ExtractXMLArray(XMLData, OpenTag, CloseTag, EndTag, SA)
            For i = 0 To SA.Length - 1
                ' Only chunks holding the record opening tag, matched case-insensitively, are
                ' turned into records.
                If CompatStd.Instr(1, SA(i), InnerTag, CompatStd.CompareMethod.Text) > 0 Then
                    'This is a term key
                    [cObj] = New t
                    ' An exception from one record's CreateFromXML is not caught per record; it
                    ' reaches the outer Catch, which ends the loop and keeps the records already
                    ' added.
                    [cObj].CreateFromXML(SA(i))
                    ' When Added refuses a record, the failure is logged under the record's Title
                    ' and the result becomes False, but the loop continues.
                    If Not Added([cObj]) Then
                        cLog.AddAction("Unable to add variable " & [cObj].Title & " to project.")
                        UpdateFromXML = False
                    End If
                End If
            Next i
            SA = Nothing
        Catch ex As Exception
            UpdateFromXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    Public Overridable Function Save(Filename As String) As Boolean
        Try
            ' DataAsXML gives "" when writing fails; the file is then left as it was.
            Dim sXML As String = DataAsXML
            ' Nothing is written when DataAsXML returns "", and Save then returns False.
            If sXML <> "" AndAlso cFile.WriteUnicodeForced(Filename, sXML) Then
                Save = True
                Exit Function
            End If

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Save = False
    End Function
    Public Overridable Function Load(Filename As String) As Boolean
        Try
            ' The existing records are cleared before the file text is parsed, so a False result
            ' can leave the database empty or partly filled.
            If CreateFromXML(cFile.ReadUnicodeForcedF(Filename), RecordName) Then
                Load = True
                Exit Function
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Load = False

    End Function
End Class
End Namespace
