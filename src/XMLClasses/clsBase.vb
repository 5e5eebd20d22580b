' Holds the shared data of a record that is kept both as a SQLite row and as XML text: ID, title,
' description, tags, notes, image path, flags, sort order, semicolon-separated alias and role
' lists, a bag of named fields and a collection of values. BaseDataAsXML writes these as
' tab-indented elements, and BaseCreateFromXML reads the same element names back after clearing
' the object. The alias and role strings are split into arrays whenever they are set or loaded, so
' each array follows its string. Saved and Changed events pass the record ID to listeners.
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat.CompatStd

Imports System.Text

Namespace LibLorbeto.XMLClasses
Public MustInherit Class clsBase
    Implements clsBaseIface
    ''' <summary>
    ''' Saved is raised by both Save and TriggerSaveEvent with the current ID; neither method writes
    ''' any data itself.
    ''' </summary>
    Public Event Saved(ID As Integer)
    ''' <summary>
    ''' Changed is raised only by TriggerChangeEvent, passing mvarID as it stands at that moment.
    ''' </summary>
    Public Event Changed(ID As Integer)

    ''' <summary>
    ''' The references are fixed but their contents are not; BaseClear empties both and
    ''' BaseCreateFromXML refills them from the same XML string.
    ''' </summary>
    Public ReadOnly cFields As New clsFields
    Public ReadOnly cValues As New clsValues

    Public Property MarkForDelete() As Boolean Implements clsBaseIface.MarkForDelete


    ''' <summary>
    ''' Goes through the overridable Title, so a subclass override of Title also changes what
    ''' ToString returns.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Title
    End Function

    ''' <summary>
    ''' Resets tags, title, description, notes, image, aliases, sort order, ID and the Unused flag,
    ''' and empties both collections; mvarAKAArray becomes Nothing, which AKAArray then reports as
    ''' {""}.
    ''' </summary>
    Public Sub BaseClear() Implements clsBaseIface.BaseClear

        mvarTags = ""
        mvarUnused = Nothing
        mvarID = Nothing
        mvarTITLE = ""
        mvarSortOrder = Nothing
        mvarImageFile = ""
        mvarDesc = ""
        mvarNotes = ""
        cFields.Clear()
        cValues.Clear()
        mvarAKA = ""
        mvarAKAArray = Nothing

    End Sub


    ''' <summary>
    ''' These sqlite-net attributes make ID the table key, with the value assigned by the database
    ''' on insert.
    ''' </summary>
    <SQLite.PrimaryKey, SQLite.AutoIncrement>
    Public Property ID() As Integer Implements clsBaseIface.ID
        Get
            Return mvarID
        End Get
        Set(value As Integer)
            mvarID = value
        End Set
    End Property

    Public Overridable Property Title() As String Implements clsBaseIface.Title
        Get
            Return mvarTITLE
        End Get
        Set(value As String)
            mvarTITLE = value
        End Set
    End Property

    ''' <summary>
    ''' Name and Title read and write the same backing field, so setting either one changes both.
    ''' </summary>
    Public Overridable Property Name() As String Implements clsBaseIface.Name
        Get
            Return mvarTITLE
        End Get
        Set(value As String)
            mvarTITLE = value
        End Set
    End Property


    Public Property Unused() As Boolean Implements clsBaseIface.Unused
        Get
            Return mvarUnused
        End Get
        Set(value As Boolean)
            mvarUnused = value
        End Set
    End Property

    Public Property Invisible() As Boolean Implements clsBaseIface.Invisible
        Get
            Return mvarInvisible
        End Get
        Set(value As Boolean)
            mvarInvisible = value
        End Set
    End Property

    ''' <summary>
    ''' Splits on semicolons only when one is present: "a;;b" gives {"a","b"}, while "a" gives {"a"}
    ''' and an empty tag string gives {""}, never an empty array.
    ''' </summary>
    Public ReadOnly Property SplitTags As String() Implements clsBaseIface.SplitTags
        Get
            If mvarTags.Contains(";") Then
                Return mvarTags.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
            Else
                Return {mvarTags}
            End If
        End Get
    End Property

    Public Property Tags() As String Implements clsBaseIface.Tags
        Get
            Return mvarTags
        End Get
        Set(value As String)
            mvarTags = value
        End Set
    End Property

    Public Property SortOrder() As Integer Implements clsBaseIface.SortOrder
        Get
            Return mvarSortOrder
        End Get
        Set(value As Integer)
            mvarSortOrder = value
        End Set
    End Property

    ''' <summary>
    ''' Starts with Title and adds each non-empty alias, so Title "X" with AKA "Y;;Z" gives X, Y, Z;
    ''' the length check drops the {""} placeholder AKAArray returns when no aliases were split.
    ''' </summary>
    Public Overridable ReadOnly Property AllKnownNames() As List(Of String)
        Get
            Dim AllNames As New List(Of String)
            AllNames.Add(Title)
            For Each strAKA As String In AKAArray
                If strAKA.Length > 0 Then
                    AllNames.Add(strAKA)
                End If
            Next
            Return AllNames
        End Get
    End Property

    Public Property AKA() As String Implements clsBaseIface.AKA
        Get
            Return mvarAKA
        End Get
        Set(value As String)
            ' Keeps the array in step with the string; value must not be Nothing because Split is
            ' called on it.
            mvarAKA = value
            mvarAKAArray = mvarAKA.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
        End Set
    End Property

    Public Property Roles() As String
        Get
            Return mvarRoles
        End Get
        Set(value As String)
            mvarRoles = value
            mvarRolesArray = mvarRoles.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
        End Set
    End Property

    Public ReadOnly Property AKAArray() As String() Implements clsBaseIface.AKAArray
        Get
            ' Returns {""} rather than Nothing so callers such as AllKnownNames can loop without a
            ' null check.
            If mvarAKAArray Is Nothing Then
                Return {""}
            Else
                Return mvarAKAArray
            End If
        End Get
    End Property

    Public ReadOnly Property RolesArray() As String()
        Get
            If mvarRolesArray Is Nothing Then
                Return {""}
            Else
                Return mvarRolesArray
            End If
        End Get
    End Property

    Public Property ImageFile() As String Implements clsBaseIface.ImageFile
        Get
            Return mvarImageFile
        End Get
        Set(value As String)
            mvarImageFile = value
        End Set
    End Property
    Public Property DescText() As String Implements clsBaseIface.DescText
        Get
            Return mvarDesc
        End Get
        Set(value As String)
            mvarDesc = value
        End Set
    End Property
    Public Property Notes() As String Implements clsBaseIface.Notes
        Get
            Return mvarNotes
        End Get
        Set(value As String)
            mvarNotes = value
        End Set
    End Property

    Public Function HasNote() As Boolean Implements clsBaseIface.HasNote
        ' Notes made only of whitespace count as no note.
        If IsNullOrWhiteSpace(mvarNotes) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A blank filter lets every record through. Otherwise the match is a case-insensitive
    ''' substring test on the whole tag string rather than per tag, so filter "art" passes tags
    ''' "smart;cart".
    ''' </summary>
    Public Function PassesTagFilter(TagFilter As String) As Boolean Implements clsBaseIface.PassesTagFilter
        If IsNullOrWhiteSpace(TagFilter) Then
            Return True
        Else
            If mvarTags.Length > 0 Then
                If mvarTags.ToLower.Contains(TagFilter.ToLower) Then
                    Return True
                End If
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' SQLite.Ignore keeps these indexed properties out of the table mapping. Each one reads and
    ''' writes cFields by name, with a default of False, 0 or "" here. Default makes obj("Name")
    ''' shorthand for the boolean lookup.
    ''' </summary>
    <SQLite.Ignore>
    Default Public Property Bools(Name As String) As Boolean
        Get
            Return cFields(Name, False)
        End Get
        Set(value As Boolean)
            cFields(Name, False) = value
        End Set
    End Property
    <SQLite.Ignore>
    Public Property Ints(Name As String) As Integer
        Get
            Return cFields.Int(Name, 0)
        End Get
        Set(value As Integer)
            cFields.Int(Name, 0) = value
        End Set
    End Property

    <SQLite.Ignore>
    Public Property Strs(Name As String) As String
        Get
            Return cFields.Str(Name, "")
        End Get
        Set(value As String)
            cFields.Str(Name, "") = value
        End Set
    End Property
    <SQLite.Ignore>
    Public Property Fields(Name As String) As String
        Get
            Return cFields.Field(Name, "")
        End Get
        Set(value As String)
            cFields.Field(Name, "") = value
        End Set
    End Property

    ''' <summary>
    ''' Each element sits in its own Try, so a failure in one is passed to cLog.AddAction and the
    ''' rest are still written. Only non-default values are emitted: ID above 0, non-blank strings,
    ''' flags that are True and a non-zero SortOrder, each on its own line indented by two tabs.
    ''' </summary>
    Public Function BaseDataAsXML() As String Implements clsBaseIface.BaseDataAsXML
        Dim strXML As String = ""
        Dim sbXML As New StringBuilder
        Try
            If mvarID > 0 Then
                strXML = vbTab & vbTab & cXML.EncloseInt(mvarID, "ID")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not IsNullOrWhiteSpace(mvarTITLE) Then
                strXML = vbTab & vbTab & cXML.EncloseCData(mvarTITLE, "Title")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not IsNullOrWhiteSpace(mvarDesc) Then
                strXML = vbTab & vbTab & cXML.EncloseCData(mvarDesc, "Desc")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not IsNullOrWhiteSpace(mvarTags) Then
                strXML = vbTab & vbTab & cXML.EncloseCData(mvarTags, "Tags")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not IsNullOrWhiteSpace(mvarImageFile) Then
                strXML = vbTab & vbTab & cXML.EncloseCData(mvarImageFile, "ImageFile")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If Not IsNullOrWhiteSpace(mvarNotes) Then
                strXML = vbTab & vbTab & cXML.EncloseCData(mvarNotes, "Notes")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If mvarUnused Then
                strXML = vbTab & vbTab & cXML.EncloseBool(mvarUnused, "Unused")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Try
            If mvarInvisible Then
                strXML = vbTab & vbTab & cXML.EncloseBool(mvarInvisible, "Invisible")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        Try
            If mvarSortOrder <> 0 Then
                strXML = vbTab & vbTab & cXML.EncloseInt(mvarSortOrder, "SortOrder")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Try
            If Not IsNullOrWhiteSpace(mvarAKA) Then
                strXML = vbTab & vbTab & cXML.EncloseCData(mvarAKA, "AKA")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try


        Try
            If Not IsNullOrWhiteSpace(mvarRoles) Then
                strXML = vbTab & vbTab & cXML.EncloseCData(mvarRoles, "Roles")
                sbXML.AppendLine(strXML)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        ' The field and value blocks are appended after the simple elements, and only when they
        ' hold data.
        If cFields.HasData Then
            sbXML.AppendLine(cFields.DataAsXML)
        End If

        If cValues.Count > 0 Then
            sbXML.AppendLine(cValues.DataAsXML)
        End If

        Return sbXML.ToString

    End Function

    ''' <summary>
    ''' Backing fields for the properties above. BaseDataAsXML and BaseCreateFromXML use them
    ''' directly, which bypasses any overridden Title or Name.
    ''' </summary>
    Friend mvarTags As String = ""
    Friend mvarUnused As Boolean
    Friend mvarID As Integer
    Friend mvarInvisible As Boolean
    Friend mvarTITLE As String = ""
    Friend mvarSortOrder As Integer
    Friend mvarImageFile As String = ""
    Friend mvarDesc As String = ""
    Friend mvarNotes As String = ""
    Public mvarAKA As String = ""
    Friend mvarAKAArray() As String
    Public mvarRoles As String = ""
    Friend mvarRolesArray() As String

    ''' <summary>
    ''' Clears first so nothing from a previous load survives in the fields BaseClear covers, then
    ''' reads each element by the same names BaseDataAsXML writes. If any read throws, it logs the
    ''' exception and returns False, leaving the fields already read in place.
    ''' </summary>
    Public Function BaseCreateFromXML(XMLData As String) As Boolean Implements clsBaseIface.BaseCreateFromXML

        BaseClear()

        Try


            mvarID = cXML.ExtractInt(XMLData, "ID")
            mvarUnused = cXML.ExtractBool(XMLData, "Unused")
            mvarInvisible = cXML.ExtractBool(XMLData, "Invisible")
            mvarSortOrder = cXML.ExtractInt(XMLData, "SortOrder")

            mvarTITLE = cXML.ExtractCData(XMLData, "Title")
            mvarDesc = cXML.ExtractCData(XMLData, "Desc")

            mvarTags = cXML.ExtractCData(XMLData, "Tags")

            mvarAKA = cXML.ExtractCData(XMLData, "AKA")
            mvarRoles = cXML.ExtractCData(XMLData, "Roles")
            Try
                ' A failed split is swallowed so the image, notes, fields and values still load;
                ' if mvarAKAArray is left Nothing, AKAArray reports {""}.
                mvarAKAArray = mvarAKA.Split({";"}, StringSplitOptions.RemoveEmptyEntries)
                mvarRolesArray = mvarRoles.Split({";"}, StringSplitOptions.RemoveEmptyEntries)

            Catch ex As Exception
                'nobody cares
            End Try

            mvarImageFile = cXML.ExtractCData(XMLData, "ImageFile")

            mvarNotes = cXML.ExtractCData(XMLData, "Notes")
            cFields.CreateFromXML(XMLData, True)
            cValues.CreateFromXML(XMLData, True)

            Return True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try

    End Function

    Public Sub TriggerSaveEvent() Implements clsBaseIface.TriggerSaveEvent
        RaiseEvent Saved(mvarID)
    End Sub

    Public Sub TriggerChangeEvent() Implements clsBaseIface.TriggerChangeEvent
        RaiseEvent Changed(mvarID)
    End Sub

    Public Sub Save() Implements clsBaseIface.Save
        RaiseEvent Saved(mvarID)
    End Sub


End Class
End Namespace
