' Holds a font's name, size and style flags. SizeInPoints reads and writes the same Size field.
' The second constructor copies name and size from another Font and replaces its style outright
' rather than adding to it.
Namespace LibLorbeto.RTB
Public Class Font

	Public Size As Single
    Public Name As String
    Public Style As FontStyle

    Public Property SizeInPoints As Single
        Get
            Return Size
        End Get
        Set(Value As Single)
            Size = Value
        End Set
    End Property

    ''' <summary>
    ''' Each style property masks Style with its single flag, so it returns that flag when set and
    ''' zero otherwise, not a Boolean.
    ''' </summary>
    Public ReadOnly Property Bold As FontStyle
        Get
            Return Style And FontStyle.Bold
        End Get
    End Property

	Public ReadOnly Property Italic As FontStyle
		Get
            Return Style And FontStyle.Italic
        End Get
	End Property

    Public ReadOnly Property Underline As FontStyle
        Get
            Return Style And FontStyle.Underline
        End Get
    End Property

    Public ReadOnly Property Strikeout As FontStyle
        Get
            Return Style And FontStyle.Strikeout
        End Get
    End Property

    Public Sub New(FontName As String, FontSize As Single)

        Size = FontSize
        Name = FontName
        Style = FontStyle.Regular

    End Sub

    Public Sub New(Font As Font, FontStyle As FontStyle)

        ' Mimic System.Drawing.Font
        Size = Font.Size
        Name = Font.Name
        Style = FontStyle

    End Sub

End Class
End Namespace
