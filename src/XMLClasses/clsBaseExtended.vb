' A base for a single record that wraps the field XML produced by its base class in its own
' element named ObjectName. DataAsXML writes the open tag, then BaseDataAsXML, then the close tag.
' CreateFromXML calls BaseClear before BaseCreateFromXML, so values from an earlier load do not
' remain. Any exception in either method is rethrown to the caller.
Imports LibLorbeto.Globals

Namespace LibLorbeto.XMLClasses
Public Class clsBaseExtended
    Inherits clsBase
    Implements clsBaseExtendedIFace


    ''' <summary>
    ''' This is a sentinel name: OpenTag and CloseTag throw while ObjectName still equals it, so a
    ''' record cannot really use "NAMEHERE" as its name.
    ''' </summary>
    Private Const UndefinedName As String = "NAMEHERE"

    Public Sub New(RecordName As String)

        ' Pass this instance the name you want to use for the name of the XML Tags
        ' this allows keeping this module generic.
        ObjectName = UndefinedName
        ' RecordName becomes the element name used for both tags.
        ObjectName = RecordName

    End Sub

    Public Property ObjectName As String Implements clsBaseExtendedIFace.ObjectName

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
        Dim Res As String = ""

        Try
            Dim SB As New System.Text.StringBuilder
            SB.AppendLine(vbTab & OpenTag)

            ' Append is used, not AppendLine, so the line breaks inside the record come from
            ' BaseDataAsXML itself.
            SB.Append(BaseDataAsXML)


            SB.AppendLine(vbTab & CloseTag)
            Res = SB.ToString
        Catch ex As Exception
            Throw
        End Try

        Return Res
    End Function

    Public Overridable Function CreateFromXML(XMLData As String) As Boolean Implements clsBaseExtendedIFace.CreateFromXML
        Dim Res As Boolean = False
        Try
            ' Without the clear, a field that is missing from the new XML would keep its old
            ' value.
            BaseClear()
            Res = BaseCreateFromXML(XMLData)
        Catch ex As Exception
            Throw
        End Try

        Return Res
    End Function
End Class
End Namespace
