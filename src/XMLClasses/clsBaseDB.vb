' Keeps an in-memory list of records of type t and turns it into XML and back. The outer element
' is named after the database and each record writes its own element. The constructor must run
' first: it builds the outer tags and makes one throwaway t to learn the record element name
' stored in RecordName. Load reads a file and passes that name to CreateFromXML, which clears the
' list and then fills it through UpdateFromXML. Save writes the output of DataAsXML, which comes
' from WriteXML.
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports System.Reflection
Imports System.Text

Namespace LibLorbeto.XMLClasses
Public Class clsBaseDB(Of t As {clsBaseExtendedIFace, New})
    Inherits clsGenericBase(Of t)

    ''' <summary>
    ''' Set by the constructor from a new t's ObjectName; Load relies on it to recognise each record
    ''' in the file.
    ''' </summary>
    Public RecordName As String = ""
    ''' <summary>
    ''' Both tags are built once in the constructor, so changing ObjectName later does not change
    ''' what WriteXML writes or what UpdateFromXML looks for.
    ''' </summary>
    Dim mvarOpenTag As String = ""
    Dim mvarCloseTag As String = ""

    Public ObjectName As String = "NAMEHERE"

    ''' <summary>
    ''' A t is created here only to read its ObjectName, so t's parameterless constructor must
    ''' already set that name.
    ''' </summary>
    Public Sub New(DBName As String)
        ' Pass this instance the name you want to use for the name of the database
        ' this allows keeping this module generic.  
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
        Dim I As Integer
        Dim COut As t

        ' Nothing is appended when this returns False, so DataAsXML returns "" and Save does not
        ' write.
        If SBP Is Nothing OrElse colObjects Is Nothing Then
            Return False
        End If

        SBP.AppendLine(vbTab & OpenTag)

        ' Each record writes itself through its own DataAsXML; this loop only adds two tabs of
        ' indentation in front of it.
        For I = colObjects.FirstIndex To colObjects.LastIndex
            COut = colObjects(I)
            SBP.AppendLine(vbTab & vbTab & COut.DataAsXML)
        Next

        SBP.AppendLine(vbTab & CloseTag)

        Return True
    End Function

    Public Overridable Function DataAsXML() As String ' implements BDB
        Dim SB As New StringBuilder

        If WriteXML(SB) Then
            Return SB.ToString
        End If

        Return ""
    End Function


    Public Function CreateFromXML(XMLData As String, RecordName As String) As Boolean

        ' Clearing first makes this a full replace, while calling UpdateFromXML directly adds to
        ' whatever is already held.
        Me.Clear()
        Return UpdateFromXML(XMLData, RecordName)

    End Function


    Public Sub RemoveByName(VarName As String)
        ' IDByTitle gives -1 when no record matches, and the match is then removed by its index
        ' passed as a string key.
        Dim VID As Integer = IDByTitle(VarName, False)
        If VID <> -1 Then
            colObjects.Remove(VID.ToString)
        End If
    End Sub

    Public Sub RemoveFlagged()
        Dim I As Integer
        For I = colObjects.LastIndex To colObjects.FirstIndex Step -1
            If colObjects(I).MarkForDelete Then
                colObjects.Remove(I)
            End If
        Next
    End Sub


    Public Function ContainsName(VarName As String) As Boolean
        Dim VID As Integer = IDByTitle(VarName, False)
        If VID <> -1 Then Return True
        Return False
    End Function


    Public Function UpdateFromXML(XMLData As String, RecordName As String) As Boolean
        Dim ErrorFree As Boolean = True
        Try
            Dim [CObj] As t

            Dim CloseOfRecord As String = cXML.CreateCloseTag(RecordName)
            Dim OpenOfRecord As String = cXML.CreateOpenTag(RecordName)


            Dim Arr(0) As String
            ' Arr is sized to one element here and is filled by ExtractXMLArray from the database
            ' tags and the record close tag; the loop below reads whatever it holds.
            cXML.ExtractXMLArray(XMLData, OpenTag, CloseTag, CloseOfRecord, Arr)

            For V As Integer = 0 To Arr.Length - 1

                ' A piece becomes a record only if it contains the record open tag, compared
                ' without regard to case, so pieces without it, such as trailing whitespace, are
                ' skipped.
                If CompatStd.Instr(1, Arr(V), OpenOfRecord, CompatStd.CompareMethod.Text) > 0 Then

                    [CObj] = New t
                    [CObj].CreateFromXML(Arr(V))

                    ' A failed add is logged and makes the result False, but the loop goes on, so
                    ' the other records still load.
                    If Not Me.Added([CObj]) Then
                        cLog.AddAction("Unable to add variable " & [CObj].Title & " to project.")
                        ErrorFree = False
                    End If
                End If
            Next

            Arr = Nothing

        Catch ex As Exception
            ' An exception stops the loop, and records added before it stay in the list.
            ErrorFree = False
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try
        Return ErrorFree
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

            ' The file text goes straight to CreateFromXML, so a successful load replaces the
            ' current contents.
            If Me.CreateFromXML(cFile.ReadUnicodeForcedF(Filename), RecordName) = True Then
                Return True
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

        Return False
    End Function
End Class
End Namespace
