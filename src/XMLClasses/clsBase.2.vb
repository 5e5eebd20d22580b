' Serves as the abstract base for XML-backed records. It holds the shared scalar members (ID,
' title, description, tags, aliases, image file, notes, flags and sort order) plus a clsFields bag
' of named extra values. BaseDataAsXML writes the non-default members as tab-indented elements
' followed by the Fields block. BaseCreateFromXML clears the object and reads the same element
' names back, so the two methods must agree on tag names. The AKA text and its split array are
' kept in step by the AKA setter and by BaseCreateFromXML, and the Saved and Changed events pass
' the current ID to listeners.
Imports System.Text
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.XMLClasses
Public MustInherit Class clsBase
    Implements clsBaseIface

#Region " Constructors & Destructors "
    Protected Sub New()

    End Sub
#End Region

#Region " Events & Delegates "
    Public Event Saved(ID As Integer) 'THIS EVENT SIGNATURE SHOULD NEVER CHANGE AS THE UNDELYING SYSTEM DEPENDS ON IT
    Public Event Changed(ID As Integer)
#End Region

#Region " Private Variables "
    ''' <summary>
    ''' Holds the named extra values and is public, so subclasses and callers reach it directly;
    ''' BaseClear and BaseCreateFromXML empty it along with the scalar members.
    ''' </summary>
    Public cFields As New clsFields
    ''' <summary>
    ''' Semicolon-separated tag list; SplitTags and PassesTagFilter both read this raw string.
    ''' </summary>
    Friend mvarTags As String = ""
    Friend mvarUnused As Boolean
    Public mvarID As Integer
    Friend mvarInvisible As Boolean
    Friend mvarTITLE As String = ""
    Friend mvarSortOrder As Integer
    Friend mvarImageFile As String = ""
    Friend mvarDesc As String = ""
    Friend mvarNotes As String = ""
    Public mvarAKA As String = ""
    ''' <summary>
    ''' Split form of mvarAKA; AKAArray reports it as a single empty string while it is Nothing.
    ''' </summary>
    Friend mvarAKAArray As String()
#End Region

    ''' <summary>
    ''' Goes through the overridable Title property, so a subclass that overrides Title changes
    ''' ToString as well.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Title
    End Function
    ''' <summary>
    ''' Resets each member except mvarInvisible to its empty value; ID and SortOrder become 0, since
    ''' Nothing is the Integer default.
    ''' </summary>
    Public Sub BaseClear() Implements clsBaseIface.BaseClear
        mvarTags = ""
        mvarUnused = False
        mvarID = Nothing
        mvarTITLE = ""
        mvarSortOrder = Nothing
        mvarImageFile = ""
        mvarDesc = ""
        mvarNotes = ""
        cFields.Clear()
        mvarAKA = ""
        mvarAKAArray = Nothing


    End Sub

    Public Property ID() As Integer Implements clsBaseIface.ID
        Get
            Return mvarID
        End Get
        Set(ByVal value As Integer)
            mvarID = value
        End Set
    End Property

    Overridable Property Title() As String Implements clsBaseIface.Title
        Get
            Return mvarTITLE
        End Get
        Set(ByVal Value As String)
            mvarTITLE = Value
        End Set
    End Property

    Public Property Unused() As Boolean Implements clsBaseIface.Unused
        Get
            Return mvarUnused
        End Get
        Set(ByVal Value As Boolean)
            mvarUnused = Value
        End Set
    End Property

    Public Property Invisible() As Boolean Implements clsBaseIface.Invisible
        Get
            Return mvarInvisible
        End Get
        Set(ByVal Value As Boolean)
            mvarInvisible = Value
        End Set
    End Property

    ''' <summary>
    ''' Without a semicolon the whole string is one element, so empty tags give {""} rather than an
    ''' empty array. With semicolons, empty pieces are dropped: "red;;blue" gives {"red", "blue"},
    ''' and ";" gives no elements.
    ''' </summary>
    ReadOnly Property SplitTags As String() Implements clsBaseIface.SplitTags
        Get
            Dim tmpArray() As String
            If mvarTags.Contains(";") Then
                tmpArray = mvarTags.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
            Else
                tmpArray = {mvarTags}
            End If

            Return tmpArray
        End Get
    End Property

    Public Property Tags() As String Implements clsBaseIface.Tags
        Get
            Return mvarTags
        End Get
        Set(ByVal Value As String)
            mvarTags = Value
        End Set
    End Property

    Public Property SortOrder() As Integer Implements clsBaseIface.SortOrder
        Get
            Return mvarSortOrder
        End Get
        Set(ByVal Value As Integer)
            mvarSortOrder = Value
        End Set
    End Property

    Public Property AKA() As String Implements clsBaseIface.AKA
        Get
            Return mvarAKA
        End Get
        Set(ByVal Value As String)
            mvarAKA = Value
            ' Setting the text also rebuilds the array and drops empty pieces, so "Al;;Bo" gives
            ' {"Al", "Bo"} and "" gives an empty array; a Nothing value makes Split throw.
            mvarAKAArray = mvarAKA.Split(New String() {";"},
                             StringSplitOptions.RemoveEmptyEntries)
        End Set
    End Property

    Public ReadOnly Property AKAArray() As String() Implements clsBaseIface.AKAArray
        Get
            ' Returns {""} only while the array is unset (initially, after BaseClear, or when the
            ' split in BaseCreateFromXML failed); after AKA = "" it returns an empty array, so
            ' callers must handle both.
            If mvarAKAArray Is Nothing Then
                Return {""}
            Else
                Return mvarAKAArray
            End If
        End Get
    End Property


    Public Property ImageFile() As String Implements clsBaseIface.ImageFile
        Get
            Return mvarImageFile
        End Get
        Set(ByVal Value As String)
            mvarImageFile = Value
        End Set
    End Property

    Public Property DescText() As String Implements clsBaseIface.DescText
        Get
            Return mvarDesc
        End Get
        Set(ByVal Value As String)
            mvarDesc = Value
        End Set
    End Property

    Public Property Notes() As String Implements clsBaseIface.Notes
        Get
            Return mvarNotes
        End Get
        Set(ByVal Value As String)
            mvarNotes = Value
        End Set
    End Property

    Public Function HasNote() As Boolean Implements clsBaseIface.HasNote
        ' Whitespace-only notes count as no note.
        If CompatStd.IsNullOrWhiteSpace(mvarNotes) Then
            Return False
        End If
        Return True
    End Function

    Public Function PassesTagFilter(TagFilter As String) As Boolean Implements clsBaseIface.PassesTagFilter
        ' A blank filter lets every item through.
        If CompatStd.IsNullOrWhiteSpace(TagFilter) Then Return True

        ' This is a case-insensitive substring test on the whole tag string, not a test of each
        ' tag: the filter "red" matches the tags "bored;blue", and a filter that contains ";" can
        ' span two tags.
        If mvarTags.ToLower.Contains(TagFilter.ToLower) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Default indexer, so obj("Done") reads or writes the boolean field Done through cFields; a
    ''' missing field reads as False.
    ''' </summary>
    Default Public Property Bools(Name As String) As Boolean
        Get
            Return cFields.Bool(Name)
        End Get
        Set(value As Boolean)
            cFields.Bool(Name) = value
        End Set
    End Property

    ''' <summary>
    ''' A missing field reads as 0; cFields.Int converts the stored text to Integer.
    ''' </summary>
    Public Property Ints(Name As String) As Integer
        Get
            Return cFields.Int(Name)
        End Get
        Set(value As Integer)
            cFields.Int(Name) = value
        End Set
    End Property

    ''' <summary>
    ''' Raw text access; a missing field reads as an empty string.
    ''' </summary>
    Public Property Fields(Name As String) As String
        Get
            Return cFields.Field(Name)
        End Get
        Set(value As String)
            cFields.Field(Name) = value
        End Set
    End Property
    ''' <summary>
    ''' Builds only the inner lines, each indented two tabs and with no enclosing element, so the
    ''' caller must wrap them. Members at their default (ID not above 0, blank text, False,
    ''' SortOrder 0) are left out and read back as defaults.
    ''' </summary>
    Function BaseDataAsXML() As String Implements clsBaseIface.BaseDataAsXML
        Dim result As String = ""
        Dim strData As New StringBuilder()
        ' Each element has its own Try, so a failing encoder is logged and the remaining elements
        ' are still written.
        Try
            If mvarID > 0 Then
                result = vbTab & vbTab & cXML.EncloseInt(mvarID, "ID")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not CompatStd.IsNullOrWhiteSpace(mvarTITLE) Then
                result = vbTab & vbTab & cXML.EncloseCData(mvarTITLE, "Title")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not CompatStd.IsNullOrWhiteSpace(mvarDesc) Then
                result = vbTab & vbTab & cXML.EncloseCData(mvarDesc, "Desc")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not CompatStd.IsNullOrWhiteSpace(mvarTags) Then
                result = vbTab & vbTab & cXML.EncloseCData(mvarTags, "Tags")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not CompatStd.IsNullOrWhiteSpace(mvarImageFile) Then
                result = vbTab & vbTab & cXML.EncloseCData(mvarImageFile, "ImageFile")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not CompatStd.IsNullOrWhiteSpace(mvarNotes) Then
                result = vbTab & vbTab & cXML.EncloseCData(mvarNotes, "Notes")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try


        Try
            If mvarUnused Then
                result = vbTab & vbTab & cXML.EncloseBool(mvarUnused, "Unused")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If mvarInvisible Then
                result = vbTab & vbTab & cXML.EncloseBool(mvarInvisible, "Invisible")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not mvarSortOrder = 0 Then
                result = vbTab & vbTab & cXML.EncloseInt(mvarSortOrder, "SortOrder")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        Try
            If Not CompatStd.IsNullOrWhiteSpace(mvarAKA) Then
                result = vbTab & vbTab & cXML.EncloseCData(mvarAKA, "AKA")
                strData.AppendLine(result)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        ' Count covers plain fields only, so the Fields block is written only when at least one
        ' plain field exists.
        If cFields.Count > 0 Then
            strData.AppendLine(cFields.DataAsXML)
        End If
        Return strData.ToString
    End Function

    ''' <summary>
    ''' Returns True when every element was read; on an exception it logs and returns False, and
    ''' members already set keep their new values.
    ''' </summary>
    Function BaseCreateFromXML(ByVal XMLData As String) As Boolean Implements clsBaseIface.BaseCreateFromXML
        ' Clearing first makes absent elements read as defaults instead of keeping values from an
        ' earlier load.
        BaseClear()
        Try

            mvarID = cXML.ExtractInt(XMLData, "ID")
            mvarUnused = cXML.ExtractBool(XMLData, "Unused")
            mvarInvisible = cXML.ExtractBool(XMLData, "Invisible")
            mvarTITLE = cXML.ExtractCData(XMLData, "Title")
            mvarDesc = cXML.ExtractCData(XMLData, "Desc")
            mvarTags = cXML.ExtractCData(XMLData, "Tags")
            mvarAKA = cXML.ExtractCData(XMLData, "AKA")
            ' Mirrors the AKA setter; a failed split is ignored and the array stays Nothing, so
            ' AKAArray gives {""}.
            Try
                mvarAKAArray = mvarAKA.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
            Catch ex As Exception
            End Try
            mvarImageFile = cXML.ExtractCData(XMLData, "ImageFile")
            mvarNotes = cXML.ExtractCData(XMLData, "Notes")

            ' True empties the field bag first, so extra values from an earlier load do not
            ' survive.
            cFields.CreateFromXML(XMLData, True)
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Listeners receive the ID as it stands when the event is raised; with no listeners this does
    ''' nothing.
    ''' </summary>
    Sub TriggerSaveEvent() Implements clsBaseIface.TriggerSaveEvent
        RaiseEvent Saved(mvarID)
    End Sub

    Sub TriggerChangeEvent() Implements clsBaseIface.TriggerChangeEvent
        RaiseEvent Changed(mvarID)
    End Sub
    ''' <summary>
    ''' Raises the same Saved event as TriggerSaveEvent; no data is written here.
    ''' </summary>
    Sub Save() Implements clsBaseIface.Save
        RaiseEvent Saved(mvarID)
    End Sub

End Class

End Namespace
