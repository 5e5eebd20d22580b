' Holds a font's name, point size and style flags. The Bold, Italic, Underline and Strikeout
' properties each mask Style with one FontStyle flag, so each returns that flag when it is set and
' zero otherwise. Style is assigned only by the constructors.
Imports LibLorbeto.Globals

Namespace LibLorbeto.RTB

    Public Class Font
        Public Size As Single
        ' is measured in Postscript Points
        Public Name As String
        Public Style As FontStyle
        ''' <summary>
        ''' Reads and writes the same Size field, so SizeInPoints and Size always agree.
        ''' </summary>
        Public Property SizeInPoints() As Single
            Get
                Return Size
            End Get
            Set(ByVal Value As Single)
                Size = Value
            End Set
        End Property
        Public ReadOnly Property Bold() As FontStyle
            Get
                Return Style And FontStyle.Bold
            End Get
        End Property
        Public ReadOnly Property Italic() As FontStyle
            Get
                Return Style And FontStyle.Italic
            End Get
        End Property
        Public ReadOnly Property Underline() As FontStyle
            Get
                Return Style And FontStyle.Underline
            End Get
        End Property
        Public ReadOnly Property Strikeout() As FontStyle
            Get
                Return Style And FontStyle.Strikeout
            End Get
        End Property
        Public Sub New(ByVal FontName As String, ByVal FontSize As Single)
            Size = FontSize
            Name = FontName
            'Set up a default style, which should translate as regular:
            Style = FontStyle.Regular
        End Sub
        ''' <summary>
        ''' Copies only name and size from Font; its Style is dropped and replaced by the given
        ''' FontStyle.
        ''' </summary>
        Public Sub New(ByVal Font As Font, ByVal FontStyle As FontStyle)
            Size = Font.Size
            Name = Font.Name
            Style = FontStyle
        End Sub
    End Class

End Namespace
