' An abstract keyed record. It holds a string Key, a sort order and a delete flag, plus named
' values in cFields and cValues. DataAsXML wraps BaseDataAsXML in an element named ObjectName;
' that inner XML holds Key, an ID when one is above zero, then the fields and values. On reading,
' BaseCreateFromXML restores these and fills a blank Key from ID, then Name, then Title, and
' throws if all of them are empty. Name is kept in cFields under "Name", so it travels with the
' fields.
Imports LibLorbeto.XMLClasses
Imports LibLorbeto.Globals
Imports System.Reflection
Imports System.Text

Namespace LibLorbeto.XMLKey
Public MustInherit Class clsBaseKey
    Implements IBaseKey

    'fields not used by base class go here
    Public ReadOnly cFields As New clsFields

    Public ReadOnly cValues As New clsValues()

    Private mvarKey As String = ""

    ''' <summary>
    ''' SortOrder is not part of the XML, and Clear sets it to -1.
    ''' </summary>
    Private mvarSortOrder As Integer
    Public Property MarkForDelete As Boolean Implements IBaseKey.MarkForDelete


    Public Sub New(RecordName As String)
        Me.ObjectName = RecordName
    End Sub

    Public Property ObjectName As String Implements IBaseKey.ObjectName

    ''' <summary>
    ''' The tag is built from ObjectName on every read, so changing ObjectName changes the tags at
    ''' once.
    ''' </summary>
    Public ReadOnly Property OpenTag As String Implements IBaseKey.OpenTag
        Get
            Return Globals.cXML.CreateOpenTag(Me.ObjectName)
        End Get
    End Property

    Public ReadOnly Property CloseTag As String Implements IBaseKey.CloseTag
        Get
            Return Globals.cXML.CreateCloseTag(Me.ObjectName)
        End Get
    End Property


    ''' <summary>
    ''' Bools, Ints, Strs and Fields all read and write the same cFields store by name. Because
    ''' Bools is the default property, key("X") is short for Bools("X").
    ''' </summary>
    Default Public Property Bools(Name As String) As Boolean
        Get
            Return cFields(Name, False)
        End Get
        Set(value As Boolean)
            cFields(Name, False) = value
        End Set
    End Property
    Public Property Ints(Name As String) As Integer
        Get
            Return cFields.Int(Name, 0)
        End Get
        Set(value As Integer)
            cFields.Int(Name, 0) = value
        End Set
    End Property
    Public Property Strs(Name As String) As String
        Get
            Return cFields.Str(Name, "")
        End Get
        Set(value As String)
            cFields.Str(Name, "") = value
        End Set
    End Property

    Public Property Fields(Name As String) As String
        Get
            Return cFields.Field(Name, "")
        End Get
        Set(value As String)
            cFields.Field(Name, "") = value
        End Set
    End Property

    ''' <summary>
    ''' Written to XML only when above zero; when a record has no Key, this value supplies it.
    ''' </summary>
    Protected Property ID_Compat As Integer Implements IBaseKey.ID_Compat ' For backwards compatibility with pre-deserialized legacy keys
    Public Property Key() As String Implements IBaseKey.Key
        Get
            Return mvarKey
        End Get
        Set(value As String)
            mvarKey = value
        End Set
    End Property

    Public Property Name() As String Implements IBaseKey.Name
        Get
            ' Name is a field in cFields, so it is stored and loaded with the other fields and not
            ' as a separate element.
            Return Strs("Name")
        End Get
        Set(value As String)
            Strs("Name") = value
        End Set
    End Property

    Public Property SortOrder() As Integer Implements IBaseKey.SortOrder
        Get
            Return mvarSortOrder
        End Get
        Set(value As Integer)
            mvarSortOrder = value
        End Set
    End Property

    Public Overridable Function DataAsXML() As String Implements IBaseKey.DataAsXML
        Try
            Dim SB As New StringBuilder
            SB.AppendLine(vbTab & OpenTag)
            ' AppendLine adds a newline after the inner XML before the close tag.
            SB.AppendLine(BaseDataAsXML())
            SB.AppendLine(vbTab & CloseTag)
            Return SB.ToString
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            Throw ex
        End Try
    End Function

    Public Function BaseDataAsXML() As String Implements IBaseKey.BaseDataAsXML
        Dim SB As New StringBuilder
        Try
            SB.AppendLine(vbTab & vbTab & cXML.Enclose(mvarKey, "Key"))
            ' An ID of zero or below is left out, so after a reload ExtractInt decides what
            ' ID_Compat becomes.
            If Me.ID_Compat > 0 Then
                SB.AppendLine(vbTab & vbTab & cXML.Enclose(Me.ID_Compat, "ID"))
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

        ' Field and value XML are trimmed and appended with no separator after the Key and ID
        ' lines.
        If cFields.HasData Then
            SB.Append(cFields.DataAsXML.Trim)
        End If

        If cValues.Count > 0 Then
            SB.Append(cValues.DataAsXML.Trim)
        End If

        Return SB.ToString

    End Function

    Public Overridable Function CreateFromXML(XMLData As String) As Boolean Implements IBaseKey.CreateFromXML
        Try
            ' Clear empties the key, the sort order and cFields before parsing; a blank key then
            ' makes BaseCreateFromXML throw, and that exception is logged and rethrown here.
            Clear()
            BaseCreateFromXML(XMLData)
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            Throw ex
        End Try
    End Function

    Public Function BaseCreateFromXML(XMLData As String) As Boolean Implements IBaseKey.BaseCreateFromXML
        mvarKey = cXML.Extract(XMLData, "Key")
        ID_Compat = cXML.ExtractInt(XMLData, "ID")
        ' Fields first: Name, a fallback for the key, is one of them.
        cFields.CreateFromXML(XMLData, True)
        cValues.CreateFromXML(XMLData, True)

        Dim CTitle As String = cXML.ExtractCData(XMLData, "Title")


        ' Example: XML with no Key element and an ID of 7 gives the key "7".
        If mvarKey = "" And Me.ID_Compat > 0 Then
            ' backwards compatibility with ID
            mvarKey = Me.ID_Compat.ToString
        End If


        ' Next fallbacks: the Name field, then the Title CDATA; both are used only while the key
        ' is still empty.
        If mvarKey.Length = 0 Then
            mvarKey = Name
        End If

        If mvarKey.Length = 0 Then
            mvarKey = CTitle
        End If

        If mvarKey.Length = 0 Then
            Throw New Exception("Key is blank in BaseCreateFromXML " & Me.ObjectName)
        End If

        Return True
    End Function

    Public Sub Clear() Implements IBaseKey.Clear
        mvarKey = ""
        ' -1 marks a record that has no sort position.
        SortOrder = -1
        cFields.Clear()
    End Sub


End Class
End Namespace
