' Implements a keyed record that writes itself as an XML block and reads itself back from one. The
' block is wrapped in tags named after ObjectName and holds an optional Key element followed by
' the fields kept in cFields. The indexed properties read and write named booleans, integers and
' strings in cFields; a missing name gives False, 0 or "". CreateFromXML clears the record before
' reading, so a reload replaces all earlier state. SortOrder lives only in memory: Clear sets it
' to -1, and neither XML method writes or reads it.
Imports LibLorbeto.Globals

Namespace LibLorbeto.XMLKey
Public MustInherit Class clsBaseKey
    Implements IBaseKey

    'Flags for this section of data. Similar to a variable.
    Public cFields As New XMLClasses.clsFields
    Private mvarKey As String = ""
    Friend mvarSortOrder As Integer 'local copy
    ' Used to define the object name for when databases are read in from file
    Public Property ObjectName As String Implements IBaseKey.ObjectName
    Sub New(RecordName As String)
        ObjectName = RecordName
    End Sub
    Public ReadOnly Property OpenTag As String Implements IBaseKey.OpenTag
        Get
            Return cXML.CreateOpenTag(ObjectName)
        End Get
    End Property

    Public ReadOnly Property CloseTag As String Implements IBaseKey.CloseTag
        Get
            Return cXML.CreateCloseTag(ObjectName)
        End Get
    End Property
    ''' <summary>
    ''' This is the Default property, so record("name") reads a boolean flag.
    ''' </summary>
    Default Public Property Bools(Name As String) As Boolean
        Get
            Return cFields.Bool(Name, False)
        End Get
        Set(ByVal Value As Boolean)
            cFields.Bool(Name, False) = Value
        End Set
    End Property
    Public Property Ints(Name As String) As Integer
        Get
            Return cFields.Int(Name, 0)
        End Get
        Set(ByVal Value As Integer)
            cFields.Int(Name, 0) = Value
        End Set
    End Property
    Public Property Fields(Name As String) As String
        Get
            Return cFields.Field(Name, "")
        End Get
        Set(ByVal Value As String)
            cFields.Field(Name, "") = Value
        End Set
    End Property
    Public Property Key As String Implements IBaseKey.Key
        Get
            Return mvarKey
        End Get
        Set(ByVal value As String)
            mvarKey = value
        End Set
    End Property
    Friend Property SortOrder As Integer
        Get
            ' Assigning to the property's own name inside Get sets the value the getter returns.
            SortOrder = mvarSortOrder
        End Get
        Set(ByVal value As Integer)
            mvarSortOrder = value
        End Set
    End Property
    Public Overridable Function DataAsXML() As String Implements IBaseKey.DataAsXML
        Try
            Dim SP As New System.Text.StringBuilder
            SP.AppendLine(vbTab & OpenTag)
            Try
                ' A blank or whitespace-only key writes no Key element at all.
                If mvarKey.Trim.Length > 0 Then
                    SP.AppendLine(vbTab & vbTab & cXML.Enclose(mvarKey, "Key"))
                End If
            Catch ex As Exception
                ' A failure while writing the key is logged, and the fields and closing tag are
                ' still written.
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            If cFields.Count > 0 Then
                SP.Append(cFields.DataAsXML)
            End If
            SP.AppendLine(vbTab & CloseTag)
            DataAsXML = SP.ToString
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Any failure gives "", so callers can test for an empty result.
            DataAsXML = ""
        End Try

    End Function
    Public Overridable Function CreateFromXML(XMLData As String) As Boolean Implements IBaseKey.CreateFromXML
        Try
            ' Clearing first means fields that are absent from XMLData do not survive from the
            ' record's earlier contents.
            Clear()
            mvarKey = cXML.Extract(XMLData, "Key")
            cFields.CreateFromXML(XMLData, True)
            CreateFromXML = True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            CreateFromXML = False
        End Try
    End Function
    Public Sub Clear() Implements IBaseKey.Clear
        mvarKey = ""
        ' After Clear, SortOrder is -1 until it is set again.
        SortOrder = -1
        cFields.Clear()
    End Sub
End Class
End Namespace
