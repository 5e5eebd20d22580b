' A keyed collection of records of type t, stored in colData under each record's Key, with the
' same outer-tag XML layout as the database writes. Reading splits the XML into record pieces and
' builds a t from each one. A record without an ID gets one from GenerateID, and Add then stores
' it, replacing any record with the same key. Save writes the text from DataAsXML, and Load reads
' a file through the two-argument CreateFromXML. Errors during reading are logged and rethrown,
' and Load turns them into False. The collection can be walked with For Each, and FirstIndex and
' LastIndex here give 1 and Count.
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports System.Reflection
Imports System.Text

Namespace LibLorbeto.XMLKey
Public Class clsBaseKeyDB(Of t As {IBaseKey, New})
    Implements IEnumerable(Of t)

    ''' <summary>
    ''' Filled in the constructor from a new t's ObjectName; Load uses it as the record element
    ''' name.
    ''' </summary>
    Public RecordName As String = ""
    Dim mvarOpenTag As String = ""
    Dim mvarCloseTag As String = ""

    Public colData As New clsCollection(Of t) ' BKDB

    ''' <summary>
    ''' ReadOnly, so the only assignment that can replace the default is the one in the constructor.
    ''' </summary>
    Public ReadOnly ObjectName As String = "NAMEHERE"

    ''' <summary>
    ''' A t is created here only to read its ObjectName, so t's constructor must set that name.
    ''' </summary>
    Public Sub New(DBName As String)
        ObjectName = DBName
        mvarOpenTag = cXML.CreateOpenTag(ObjectName)
        mvarCloseTag = cXML.CreateCloseTag(ObjectName)

        Dim [CObj] As New t
        RecordName = [CObj].ObjectName

    End Sub

    Public ReadOnly Property OpenTag As String
        Get
            Return mvarOpenTag
        End Get
    End Property

    Public ReadOnly Property CloseTag As String
        Get
            Return mvarCloseTag
        End Get
    End Property

    Public Function WriteXML(SBP As StringBuilder) As Boolean
        Dim ErrorFree As Boolean = True
        Dim I As Integer
        Dim COut As t

        ' If one record's DataAsXML throws, the result is False; DataAsXML then returns "", and
        ' the partial text in its local builder is dropped.
        Try

            SBP.AppendLine(vbTab & OpenTag)

            For I = colData.FirstIndex To colData.LastIndex
                COut = colData(I)
                ' No extra indentation is added; each record's DataAsXML brings its own tabs and
                ' line breaks.
                SBP.AppendLine(COut.DataAsXML)
            Next

            SBP.AppendLine(vbTab & CloseTag)


        Catch ex As Exception
            ErrorFree = False
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())

        End Try
        Return ErrorFree
    End Function

    Public Overridable Function DataAsXML() As String ' implements BDB
        Dim SB As New StringBuilder

        If WriteXML(SB) Then
            Return SB.ToString
        End If

        Return ""
    End Function


    Public Function CreateFromXML(XMLData As String, RecordName As String) As Boolean

        Me.Clear()
        Return UpdateFromXML(XMLData, RecordName)

    End Function


    Public Function CreateFromXML(XMLData As String, RecordName As String, LimitToEnclosingTags As Boolean) As Boolean

        ' Clearing first makes this a full replace; LimitToEnclosingTags is passed through
        ' unchanged.
        Clear()
        Return UpdateFromXML(XMLData, RecordName, LimitToEnclosingTags)

    End Function

    Public Sub Clear()
        Try
            ' Each record is cleared before the collection is emptied. An error here is only
            ' logged, so colData.Clear still runs.
            For I As Integer = colData.FirstIndex To colData.LastIndex
                colData.Item(I).Clear()
            Next
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try
        colData.Clear()
    End Sub

    Public Function UpdateFromXML(XMLData As String, RecordName As String) As Boolean
        ' By default the whole input is searched, with no cut to this collection's tags first.
        Return UpdateFromXML(XMLData, RecordName, False)
    End Function


    Public Function UpdateFromXML(XMLData As String, RecordName As String, LimitToEnclosingTags As Boolean) As Boolean
        Dim ErrorFree As Boolean = True
        Try
            If LimitToEnclosingTags Then
                ' When asked, the input is first cut down with ExtractWithTags using this
                ' collection's own tags, which keeps records of the same name in other sections
                ' out.
                XMLData = cXML.ExtractWithTags(XMLData, OpenTag, CloseTag)
            End If



            Dim [CObj] As t
            Dim CloseOfRecord As String = cXML.CreateCloseTag(RecordName)
            Dim OpenOfRecord As String = cXML.CreateOpenTag(RecordName)


            Dim Arr(0) As String
            cXML.ExtractXMLArray(XMLData, OpenTag, CloseTag, CloseOfRecord, Arr)

            For V As Integer = 0 To Arr.Length - 1
                ' Only pieces containing the record open tag, compared without regard to case,
                ' become records.
                If CompatStd.Instr(1, Arr(V), OpenOfRecord, CompatStd.CompareMethod.Text) > 0 Then
                    [CObj] = New t
                    ' This throws when a record's key ends up blank; the exception goes up through
                    ' the catch below, so one bad record ends the whole load while records already
                    ' added stay.
                    [CObj].CreateFromXML(Arr(V))

                    ' Records that carry no positive ID get one, so every loaded record has an ID
                    ' above zero.
                    If [CObj].ID_Compat <= 0 Then
                        [CObj].ID_Compat = GenerateID()
                    End If

                    Try
                        ' Add replaces an existing record with the same key, so when a key appears
                        ' twice in the XML the later record is the one kept.
                        If Not Me.Add([CObj]) Then
                            ErrorFree = False
                        End If
                    Catch ex As Exception
                        cLog.AddAction(ex.Message)
                        Throw
                    End Try
                End If
            Next

            Arr = Nothing

        Catch ex As Exception
            ErrorFree = False
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            ' Unlike the database class, the error is rethrown after logging; Load catches it and
            ' returns False.
            Throw
        End Try
        Return ErrorFree
    End Function

    ''' <summary>
    ''' An empty collection gives 1. Otherwise the search starts at LastIndex + 1 and steps up while
    ''' colData.Contains(I) is true. Example: with 3 records it tries 4 first.
    ''' </summary>
    Private Function GenerateID() As Integer
        ' Return the next available ID
        Dim I As Integer
        If colData.Count = 0 Then
            I = 1
        Else
            I = colData.LastIndex + 1
            Do While colData.Contains(I)
                I += 1
            Loop
        End If
        Return I
    End Function

    Public Function Contains(Key As String) As Boolean
        Return colData.Contains(Key)
    End Function

    ''' <summary>
    ''' db("k") returns Nothing for a missing key instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property ByKey(Key As String) As t
        Get
            Return Item(Key)
        End Get
    End Property

    Public ReadOnly Property Item(Key As String) As t
        Get
            If colData.ContainsKey(Key) Then
                Return colData.Item(Key)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Update and Add do the same thing: insert the record, or replace the one with the same key.
    ''' </summary>
    Public Function Update(cObject As t) As Boolean
        Return Add(cObject)
    End Function


    Public Function Add(cObject As t, Optional Key As String = "") As Boolean

        Try

            If cObject Is Nothing Then
                Throw New ArgumentNullException(NameOf(cObject), $"Passed Nothing to Add() in clsBaseKeyDB(Of {GetType(t).Name}).")
            End If

            ' A non-empty Key argument is written onto the object itself before it is stored, so
            ' the caller's object keeps the new key.
            If Key.Length > 0 Then
                cObject.Key = Key
            End If

            If String.IsNullOrEmpty(cObject.Key) Then
                Throw New ArgumentException($"Key is blank in Add() of clsBaseKeyDB(Of {GetType(t).Name}).", NameOf(cObject))

            End If

            ' Removing first and then adding replaces a record that has the same key, so adding a
            ' key twice does not throw.
            If colData.Contains(cObject.Key) Then colData.Remove(cObject.Key)

            colData.Add(cObject, cObject.Key, Nothing, Nothing)
            Return True

        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            ' A Nothing object or a blank key ends up as an exception in the caller, after it has
            ' been logged here.
            Throw
        End Try
    End Function

    Public Function Remove(Key As String) As Boolean
        If colData.Contains(Key) Then
            colData.Remove(Key)
            Return True
        End If
        Return False
    End Function

    Public Overridable Function Save(Filename As String) As Boolean
        Try
            ' DataAsXML gives "" when writing fails; the file is then left as it was.
            Dim sXML As String = Me.DataAsXML
            If sXML <> "" AndAlso cFile.WriteUnicodeForced(Filename, sXML) = True Then
                Return True
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

        Return False
    End Function

    Public Overridable Function Load(Filename As String) As Boolean
        Try
            ' The two-argument overload is used, so the whole file is searched for records.
            If Me.CreateFromXML(cFile.ReadUnicodeForcedF(Filename), RecordName) = True Then
                Return True
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

        Return False
    End Function

    Public Sub RemoveFlagged()
        Dim I As Integer
        ' The loop runs backwards so that removals do not shift the items still to be checked.
        For I = colData.LastIndex To colData.FirstIndex Step -1
            If colData(I).MarkForDelete Then
                colData.Remove(I)
            End If
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            If colData Is Nothing Then
                Return 0
            Else
                Return colData.Count
            End If
        End Get
    End Property

    Public Function ByIndex(I As Integer) As t
        Return colData.Item(I)
    End Function

    ''' <summary>
    ''' Fixed at 1, and LastIndex returns Count, so a loop from FirstIndex to LastIndex with ByIndex
    ''' visits every record.
    ''' </summary>
    Public Function FirstIndex() As Integer
        Return 1
    End Function

    Public Function LastIndex() As Integer
        Return colData.Count
    End Function


    Public Function ByName(LookFor As String) As t
        ' A linear scan that returns the first record whose Name matches without regard to case,
        ' or Nothing if none does.
        For Each O As IBaseKey In colData
            If String.Equals(O.Name, LookFor, StringComparison.OrdinalIgnoreCase) Then
                Return CType(O, t)
            End If
        Next

        Return Nothing
    End Function


    Public Sub RemoveByIndex(Index As Integer)
        ' An index outside the range is ignored without any error.
        If Index >= colData.FirstIndex And Index <= colData.LastIndex Then
            colData.Remove(Index)
        End If
    End Sub


    Public Function GetEnumerator() As IEnumerator(Of t) Implements IEnumerable(Of t).GetEnumerator
        ' Enumeration follows colData's own order.
        Return colData.GetEnumerator
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
End Namespace
