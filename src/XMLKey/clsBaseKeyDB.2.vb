' Keeps a collection of keyed records, writes it as one XML block and rebuilds it from one. The
' constructor builds the collection's tags from DBName and creates a throwaway t only to learn the
' record tag name, RecordName. Writing runs Save, then DataAsXML, then WriteXML, which appends
' each record's own DataAsXML. Reading runs Load, then CreateFromXML, which clears and then calls
' UpdateFromXML; that method builds a new t for each record chunk and stores it through Add. Add
' stores each record under its Key and replaces any entry with the same key, so a later duplicate
' wins.
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Namespace LibLorbeto.XMLKey
Public Class clsBaseKeyDB(Of t As {IBaseKey, New})
    Implements IEnumerable

    Public RecordName As String = ""
    Private mvarOpenTag As String = ""
    Private mvarCloseTag As String = ""
    ''' <summary>
    ''' Records are stored by their Key, and WriteXML walks them by index from FirstIndex to
    ''' LastIndex.
    ''' </summary>
    Public colData As New clsCollection(Of t) 'local copy
    Public ObjectName As String = "NAMEHERE"

    Sub New(DBName As String)
        ObjectName = DBName
        mvarOpenTag = cXML.CreateOpenTag(ObjectName)
        mvarCloseTag = cXML.CreateCloseTag(ObjectName)
        ' The New constraint allows a blank record to be created here just to read its ObjectName.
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
        ' The result starts as True and only an exception turns it False; text already appended to
        ' SBP stays there.
        WriteXML = True
        Try
            SBP.AppendLine(vbTab & OpenTag)
            For x = colData.FirstIndex To colData.LastIndex
                [cObj] = colData.Item(x)
                SBP.AppendLine([cObj].DataAsXML)
            Next

            SBP.AppendLine(vbTab & CloseTag)
        Catch ex As Exception
            WriteXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    Public Overridable Function DataAsXML() As String
        Dim SBP As New System.Text.StringBuilder
        If WriteXML(SBP) Then
            Return (SBP.ToString)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' The RecordName parameter hides the field of the same name; Load passes the field.
    ''' </summary>
    Public Function CreateFromXML(XMLData As String, RecordName As String) As Boolean
        Clear()
        CreateFromXML = UpdateFromXML(XMLData, RecordName)
    End Function
    Public Sub Clear()
        Try
            Dim i As Integer
            For i = colData.FirstIndex To colData.LastIndex
                ' Each record is cleared in place before the collection is emptied, so other
                ' references to these records also lose their data. colData.Clear runs outside the
                ' Try, so the collection is emptied even after a logged failure.
                colData.Item(i).Clear()
            Next i
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        colData.Clear()
    End Sub
    Public Function UpdateFromXML(XMLData As String, RecordName As String) As Boolean
        UpdateFromXML = True
        Try
            Dim [cObj] As t
            Dim i As Integer
            Dim EndTag As String, InnerTag As String
            EndTag = cXML.CreateCloseTag(RecordName)
            InnerTag = cXML.CreateOpenTag(RecordName)
            Dim SA() As String
            ReDim SA(0)
            ' SA is filled by ExtractXMLArray from XMLData, given the collection's tags and the
            ' record closing tag.
            cXML.ExtractXMLArray(XMLData, OpenTag, CloseTag, EndTag, SA)
            For i = 0 To SA.Length - 1
                ' Only chunks that contain the record opening tag become records. The match is
                ' case-insensitive and starts at position 1, so any other chunk is skipped.
                If CompatStd.Instr(1, SA(i), InnerTag, CompatStd.CompareMethod.Text) > 0 Then
                    'This is a term key
                    [cObj] = New t
                    Try
                        [cObj].CreateFromXML(SA(i))
                    Catch ex As Exception
                        ' A record that cannot be read has no key, so Add below refuses it.
                    End Try
                    ' A refused record sets the result to False, but the loop goes on. For
                    ' example, if the second of three records has a blank key, two records are
                    ' added and the method returns False.
                    If Not Add([cObj]) Then
                        cLog.AddAction("Unable to add item " & [cObj].Key & " to project.")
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
    Public Function Contains(Key As String) As Boolean
        Contains = colData.Contains(Key)
    End Function
    ''' <summary>
    ''' An unknown key returns Nothing instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(Key As String) As t
        Get
            If colData.ContainsKey(Key) Then
                Return (colData.Item(Key))
            Else
                Return CType(Nothing, t)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Update is the same operation as Add: it inserts the record or replaces the one with the same
    ''' key.
    ''' </summary>
    Public Function Update(cObject As t) As Boolean
        Return (Add(cObject))
    End Function
    Public Function Add(cObject As t) As Boolean
        Try
            ' A blank key throws here; the Catch below logs it and returns False.
            If cObject.Key.Length = 0 Then
                Throw (New Exception("Key is blank in ADD"))
            End If
            ' Removing the old entry first lets a record with an existing key replace it instead
            ' of being refused.
            If colData.Contains(cObject.Key) Then
                colData.Remove(cObject.Key)
            End If
            colData.Add(cObject, cObject.Key, Nothing, Nothing)
            Add = True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Add = False
        End Try
    End Function
    Public Function Remove(Key As String) As Boolean
        If colData.Contains(Key) Then
            colData.Remove(Key)
            Remove = True
        Else
            ' An unknown key returns False without logging.
            Remove = False
        End If
    End Function
    Public Overridable Function Save(Filename As String) As Boolean
        Try
            ' DataAsXML gives "" when writing fails; the file is then left as it was.
            Dim sXML As String = DataAsXML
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

            ' Once the file text has been read, the existing records are cleared before parsing,
            ' so a load that returns False can leave the collection empty or partly filled.
            If CreateFromXML(cFile.ReadUnicodeForcedF(Filename), RecordName) Then
                Load = True
                Exit Function
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Load = False

    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Enumeration goes straight over colData, in that collection's own order.
        Return (colData.GetEnumerator)
    End Function
End Class
End Namespace
