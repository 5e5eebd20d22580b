' Keeps a record's extra named values as text, with typed views (boolean, integer, double, date
' and string) that convert on each read and write, plus named lists of strings. Plain values live
' in colFields, keyed by name. Lists live in colCollections, and colCollectionNames records each
' list name once, in first-use order. DataAsXML writes both inside a Fields element, with list
' items named Field_<list>_COLVAR_<index>. CreateFromXML reverses this and sends any name that
' contains the suffix into the list named by its prefix.
Imports System.Text
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.XMLClasses
Public Class clsFields
    ''' <summary>
    ''' Marks a field name as a list item; the text before the marker is the list name.
    ''' </summary>
    Private Const ColSuffix = "_COLVAR_"
#Region " Private Variables "
    Private colCollections As New clsCollection(Of clsCollection(Of String))
    ''' <summary>
    ''' List names in first-use order; DataAsXML walks this list rather than colCollections, so a
    ''' list is written only if its name is here.
    ''' </summary>
    Private colCollectionNames As New clsCollection(Of String)
    Public Const OpenTag As String = "<Fields>"
    Public Const CloseTag As String = "</Fields>"

    ''' <summary>
    ''' Plain fields keyed by name; Count, Contains and Remove see only these and never the lists.
    ''' </summary>
    Private colFields As New clsCollection(Of clsField)
#End Region

#Region " Public Methods "
    Public Sub Clear()
        colFields.Clear()
        colCollectionNames.Clear()
        colCollections.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return colFields.Count
        End Get
    End Property

    Function Contains(strKey As String) As Boolean
        Return colFields.Contains(strKey)
    End Function

    Sub Remove(strKey As String)
        If colFields.Contains(strKey) Then
            colFields.Remove(strKey)
        End If
    End Sub

    ''' <summary>
    ''' Reading gives DefaultValue when the field is missing, and False when it is empty or "0"; any
    ''' other stored text reads as True. Writing always stores "1" or "0".
    ''' </summary>
    Default Public Property Bool(Name As String, Optional DefaultValue As Boolean = False) As Boolean
        Get
            ' A missing field reads as DefaultValue.
            Dim strTest As String = Me.Field(Name, If(DefaultValue, "1", ""))
            If strTest = "" Or strTest = "0" Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If value Then
                Me.Field(Name, "") = "1"
            Else
                Me.Field(Name, "") = "0"
            End If
        End Set
    End Property

    Public Property Int(Name As String, Optional DefaultValue As Integer = 0) As Integer
        Get
            ' DefaultValue is passed as text and the result is converted back to Integer, so a
            ' stored "12" reads as 12, and text that is not a number makes the conversion throw.
            Return Me.Field(Name, DefaultValue)
        End Get
        Set(value As Integer)
            Me.Field(Name, "") = value.ToString
        End Set
    End Property
    Public Property Float(Name As String, Optional DefaultValue As Double = 0) As Double
        Get
            ' Uses the same text round trip as Int; both ToString and the conversion back use the
            ' current culture's number format.
            Return Me.Field(Name, DefaultValue)
        End Get
        Set(value As Double)
            Me.Field(Name, "") = value.ToString
        End Set
    End Property
    Public Property DateTimeValue(Name As String) As Date
        'This is needed because for time entries, task entries etc i want to be able to have a user selectable empty time, AND
        'the normal date time conversions don't acknowledge empty date times (as there is no such thing)
        Get
            ' Missing or unparsable text reads as the OLE Automation zero date, which the setter's
            ' catch also stores, so that date acts as this property's empty value.
            Try
                Return Date.Parse(Me.Field(Name, ""))
            Catch ex As Exception
                Return Date.FromOADate(0)
            End Try
        End Get
        Set(value As Date)
            Try
                Me.Field(Name, "") = value.ToString
            Catch ex As Exception
                Me.Field(Name, "") = Date.FromOADate(0).ToString
            End Try
        End Set
    End Property
    Public Property DateTime(Name As String) As Date
        'This is needed because for time entries, task entries etc i want to be able to have a user selectable empty time, AND
        'the normal date time conversions don't acknowledge empty date times (as there is no such thing)
        Get
            ' Unlike DateTimeValue, empty text reads as Date(0), which is zero ticks; non-empty
            ' text that is not a date makes Convert.ToDateTime throw.
            If Me.Field(Name, "").Length = 0 Then
                Return New Date(0)
            Else
                Return Convert.ToDateTime(Me.Field(Name, ""))
            End If
        End Get
        Set(value As Date)
            Me.Field(Name, "") = Convert.ToString(value)
        End Set
    End Property
    Public Property Str(Name As String, Optional DefaultValue As String = "") As String
        Get
            Return Me.Field(Name, DefaultValue)
        End Get
        Set(value As String)
            Me.Field(Name, "") = value
        End Set
    End Property
    ''' <summary>
    ''' Reading a missing list creates and registers an empty one, so the getter never returns
    ''' Nothing and the name joins the output order.
    ''' </summary>
    Public Property Collection(CollectionName As String) As clsCollection(Of String)
        Get
            If colCollections.Contains(CollectionName) = False Then
                colCollections.Add(New clsCollection(Of String), CollectionName)
                colCollectionNames.Add(CollectionName, CollectionName)
            End If
            Return colCollections.ByKey(CollectionName)
        End Get
        Set(value As clsCollection(Of String))
            ' Replaces the stored list with value and registers the name only once, so an existing
            ' name keeps its place in the output order.
            Try
                If colCollections.ContainsKey(CollectionName) Then
                    colCollections.Remove(CollectionName)
                End If
                If colCollectionNames.Contains(CollectionName) = False Then
                    colCollectionNames.Add(CollectionName, CollectionName)
                End If
                colCollections.Add(value, CollectionName)
            Catch ex As Exception
                Throw ex
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Keyed add: an existing item with the same key is replaced, and the list is then stored back
    ''' under its name.
    ''' </summary>
    Public Sub AddToCollection(CollectionName As String, Value As String, Key As String)
        Dim colCol As clsCollection(Of String)

        'Get the correct collection, if Present then remove and re-add, if not then just add
        colCol = Collection(CollectionName)
        Try
            If colCol.ContainsKey(Key) Then
                colCol.Remove(Key)
            End If
            colCol.Add(Value, Key)
            colCollections.Remove(CollectionName)
            colCollections.Add(colCol, CollectionName)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Sub AddToCollection(CollectionName As String, Value As String)
        Dim colCol As clsCollection(Of String)

        'Get the correct collection, if Present then remove and re-add, if not then just add
        colCol = Collection(CollectionName)
        Try
            ' Removing an earlier equal value first moves it to the end instead of duplicating it:
            ' {"a","b"} plus "a" gives {"b","a"}. Only the last match is removed, so a list loaded
            ' with duplicates keeps the others.
            RemoveFromCollection(CollectionName, Value)
            colCol.Add(Value, "")
            colCollections.Remove(CollectionName)
            colCollections.Add(colCol, CollectionName)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Scans the 1-based indexes from the end and returns the highest matching index, or -1 when
    ''' the value is absent or the list is empty.
    ''' </summary>
    Private Function IndexInCollection(cCol As clsCollection(Of String), Value As String) As Integer
        Dim intPos As Integer
        Try

            For intPos = cCol.Count To 1 Step -1
                If cCol.Item(intPos) = Value Then
                    Return intPos
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Returns True only when a match was removed; naming an unknown list creates that list through
    ''' the Collection getter.
    ''' </summary>
    Public Function RemoveFromCollection(CollectionName As String, Value As String) As Boolean
        Dim bolOK As Boolean = False
        Dim colCol As clsCollection(Of String)
        Dim intPos As Integer
        Try
            'Get the correct collection
            colCol = Collection(CollectionName)
            intPos = IndexInCollection(colCol, Value)
            If intPos > -1 Then
                ' List entries are kept in their collection, not in colFields.
                colCol.Remove(intPos)
                bolOK = True
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return bolOK
    End Function
    ''' <summary>
    ''' Swaps in a new empty list but does not add the name to colCollectionNames, and it swallows
    ''' any exception.
    ''' </summary>
    Public Sub EraseAllFromCollection(CollectionName As String)
        Dim colCol As clsCollection(Of String)
        Try
            colCol = New clsCollection(Of String)
            colCollections.Remove(CollectionName)
            colCollections.Add(colCol, CollectionName)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The getter returns DefaultValue only for a missing name; a stored empty value comes back as
    ''' empty.
    ''' </summary>
    Public Property Field(Name As String, Optional DefaultValue As String = "") As String
        Get
            If colFields.Contains(Name) Then
                Return colFields.Item(Name).Value
            Else
                Return DefaultValue
            End If
        End Get
        Set(value As String)
            Dim tmpField As clsField

            ' An existing field is updated in place, so it keeps its first-written position in
            ' colFields and in the XML.
            If colFields.Contains(Name) Then
                tmpField = colFields.Item(Name)
            Else
                tmpField = New clsField
                tmpField.Name = Name
                colFields.Add(tmpField, Name)
            End If
            tmpField.Value = value
        End Set
    End Property

    ''' <summary>
    ''' With ClearFirst False, loaded values are merged, and a name already present is replaced by
    ''' the loaded one. An error on one field is logged and the loop moves on; an error outside the
    ''' loop is logged and ends the load.
    ''' </summary>
    Sub CreateFromXML(XMLData As String, ClearFirst As Boolean)

        Dim strFieldsData() As String
        Dim strData As String
        Dim tmpField As clsField

        Dim strFieldName As String
        Dim strCollectionName As String

        If ClearFirst Then Me.Clear()

        Try
            ReDim strFieldsData(0)

            cXML.ExtractXMLArray(XMLData, OpenTag, CloseTag, "</Field_", strFieldsData)
            For Each strData In strFieldsData
                If strData IsNot Nothing Then
                    If strData.Contains("<Field_") Then
                        tmpField = New clsField
                        Try
                            ' The code takes the extracted text as Name>Value, and everything
                            ' after the first > becomes the value: "Colour>red" gives Name
                            ' "Colour" and Value "red".
                            strData = cXML.Extract(strData, "<Field_", "</Field_")
                            tmpField.Name = CompatStd.Left(strData, CompatStd.Instr(strData, ">", CompatStd.CompareMethod.Text) - 1)
                            strData = CompatStd.Mid(strData, CompatStd.Instr(strData, ">", CompatStd.CompareMethod.Text) + 1)
                            tmpField.Value = strData
                            ' Entries with an empty name or an empty value are skipped, so empty
                            ' values are never loaded.
                            If tmpField.Name.Length > 0 And tmpField.Value.Length > 0 Then
                                ' A repeated name replaces the earlier field and moves to the end
                                ' of colFields.
                                If Me.colFields.Contains(tmpField.Name) Then
                                    Me.colFields.Remove(tmpField.Name)
                                End If
                                If tmpField.Name.Contains(ColSuffix) = False Then
                                    Me.colFields.Add(tmpField, tmpField.Name)
                                Else

                                    ' List items are appended in XML order and the index after the
                                    ' suffix is not used, so "Phones_COLVAR_2" followed by
                                    ' "Phones_COLVAR_1" loads in that order.
                                    strFieldName = tmpField.Name
                                    strCollectionName = ExtractCollectionName(strFieldName)
                                    With Me.Collection(strCollectionName)
                                        .Add(tmpField.Value, "")
                                    End With
                                End If
                            End If
                        Catch ex As Exception
                            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
                        End Try
                    End If
                End If
            Next
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Function ExtractCollectionName(strFieldName As String) As String
        'This converts the fieldname: "Collection_x"
        'to the ColectionName which must be "Collection"
        Try
            ' The text before the suffix is kept, so "My_Phones_COLVAR_3" gives "My_Phones".
            ' Returns "" when there is no suffix.
            Return strFieldName.Substring(0, strFieldName.IndexOf(ColSuffix))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The Fields tags sit two tabs in and the entries three tabs in; plain fields with empty or
    ''' Nothing values are left out.
    ''' </summary>
    Public Function DataAsXML() As String
        Dim strData As String
        Dim tmpData As clsField
        Dim strCollectionName As String
        Dim colColCollection As clsCollection(Of String)
        Dim colInCollection As String

        Try
            With New StringBuilder()
                .AppendLine(vbTab & vbTab & OpenTag)

                For x = 1 To colFields.Count
                    tmpData = colFields(x)
                    If tmpData.Value IsNot Nothing Then
                        If tmpData.Value.Length > 0 Then
                            .AppendLine(vbTab & vbTab & vbTab & cXML.Enclose(tmpData.Value, "Field_" & tmpData.Name))
                        End If
                    End If
                Next
                ' Lists are written in first-use order, and each item is named list + suffix +
                ' index: items 1 and 2 of list "Phones" become Field_Phones_COLVAR_1 and
                ' Field_Phones_COLVAR_2.
                For x = 1 To colCollectionNames.Count
                    strCollectionName = colCollectionNames.Item(x)
                    colColCollection = Collection(strCollectionName)
                    For y = colColCollection.FirstIndex To colColCollection.LastIndex
                        colInCollection = colColCollection(y)
                        .AppendLine(vbTab & vbTab & vbTab & cXML.Enclose(colInCollection, "Field_" & strCollectionName & ColSuffix & y))
                    Next
                Next
                .AppendLine(vbTab & vbTab & CloseTag)
                strData = .ToString
            End With
            Return strData
        Catch ex As Exception
            ' On an error the method logs it and returns an empty string, so callers never get a
            ' partial block.
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return ""
        End Try

    End Function

#End Region

End Class
End Namespace
