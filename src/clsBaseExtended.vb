' Wraps the XML data of XMLClasses.clsBase in tags named after ObjectName, so it can serve as a
' record for clsBaseDB. Both tag getters throw while ObjectName still equals the placeholder, and
' DataAsXML catches that and returns "". CreateFromXML runs BaseClear before BaseCreateFromXML, so
' earlier values never carry over into the loaded record.
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class clsBaseExtended
    Inherits XMLClasses.clsBase
    Implements clsBaseExtendedIFace

    Private Const UndefinedName As String = "NAMEHERE"
    ' Used to define the object name for when databases are read in from file
    Public Property ObjectName As String Implements clsBaseExtendedIFace.ObjectName
    Sub New(RecordName As String)
        ' The placeholder is overwritten at once; only a RecordName of "NAMEHERE" leaves the tags
        ' unusable.
        ObjectName = UndefinedName
        ObjectName = RecordName
    End Sub
    Public ReadOnly Property OpenTag As String Implements clsBaseExtendedIFace.OpenTag
        Get
            If ObjectName = UndefinedName Then
                Throw New Exception("You cannot call 'OpenTag' before setting the Objectname")
            End If
            Return cXML.CreateOpenTag(ObjectName)
        End Get
    End Property

    Public ReadOnly Property CloseTag As String Implements clsBaseExtendedIFace.CloseTag
        Get
            If ObjectName = UndefinedName Then
                Throw New Exception("You cannot call 'CloseTag' before setting the Objectname")
            End If
            Return cXML.CreateCloseTag(ObjectName)
        End Get
    End Property
    Public Overridable Function DataAsXML() As String Implements clsBaseExtendedIFace.DataAsXML
        ' The result is set to "" first, so any exception, including one from a tag getter,
        ' returns an empty string.
        DataAsXML = ""
        Try
            Dim SB As New System.Text.StringBuilder
            SB.AppendLine(vbTab & OpenTag)
            SB.Append(BaseDataAsXML())
            SB.AppendLine(vbTab & CloseTag)
            DataAsXML = SB.ToString
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    Public Overridable Function CreateFromXML(XMLData As String) As Boolean Implements clsBaseExtendedIFace.CreateFromXML
        ' The result stays False unless BaseCreateFromXML completes.
        CreateFromXML = False
        Try
            BaseClear()
            CreateFromXML = BaseCreateFromXML(XMLData)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
End Class
End Namespace
