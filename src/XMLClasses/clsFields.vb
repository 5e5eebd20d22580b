' Keeps a set of named string values and named string lists, and moves them to and from a <Fields>
' XML block. Single values live in colFields keyed by name, and Bool, Int, Float, DateTime,
' DateTimeValue and Str convert to and from the string that Field reads and writes. Lists live in
' colCollections, while colCollectionNames records each list name in the order it was first
' registered, and DataAsXML follows that order. DataAsXML writes each list item as its own Field_
' element whose name carries ColSuffix and an index, and CreateFromXML splits such names back into
' list items.
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.XMLClasses
Imports System.Text

Namespace LibLorbeto.XMLClasses
Public Class clsFields
    ''' <summary>
    ''' A field name containing this text is loaded as a list item, not a plain field.
    ''' </summary>
    Const ColSuffix As String = "_COLVAR_"

    ' A Collection of Collections
    Private colCollections As clsCollection(Of clsCollection(Of String)) = New clsCollection(Of clsCollection(Of String))
    ''' <summary>
    ''' Holds each list name as both value and key, in registration order; DataAsXML walks this
    ''' rather than colCollections.
    ''' </summary>
    Private colCollectionNames As clsCollection(Of String) = New clsCollection(Of String)

    Public Const OpenTag As String = "<Fields>"
    Public Const CloseTag As String = "</Fields>"

    Private colFields As New clsCollection(Of XMLClasses.clsField)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Empties fields, list names and lists together, so the three stores never disagree after a
    ''' reset.
    ''' </summary>
    Public Sub Clear()
        colFields.Clear()
        colCollectionNames.Clear()
        colCollections.Clear()
    End Sub

    Public ReadOnly Property Fields() As clsCollection(Of clsField)
        Get
            Return colFields
        End Get
    End Property

    ''' <summary>
    ''' Counts plain fields only; lists are not included.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return colFields.Count
        End Get
    End Property

    Public ReadOnly Property HasData As Boolean
        Get
            ' A registered list counts even when it is empty, and reading Collection registers
            ' one.
            If (colFields.Count + colCollectionNames.Count) > 0 Then Return True Else Return False
        End Get
    End Property

    Public Function Contains(strKey As String) As Boolean
        Return colFields.Contains(strKey)
    End Function

    Public Sub Remove(strKey As String)
        ' Removes plain fields only, and does nothing when the name is absent.
        If colFields.Contains(strKey) Then colFields.Remove(strKey)
    End Sub

    ''' <summary>
    ''' As the default property, indexing the object by name reads and writes a Boolean.
    ''' </summary>
    Default Public Property Bool(ByVal Name As String, Optional ByVal DefaultValue As Boolean = False) As Boolean
        Get
            ' A missing field reads as DefaultValue.
            Dim strTest As String = Field(Name, If(DefaultValue, "1", ""))
            ' "0" also reads as false, so a value of "0" from a file is not true.
            If strTest = "" Or strTest = "0" Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                Field(Name) = "1"
            Else
                ' False is stored as "", which DataAsXML does not write out.
                Field(Name) = ""
            End If
        End Set
    End Property

    Public Property Int(ByVal Name As String, Optional ByVal DefaultValue As Integer = 0) As Integer
        Get
            ' The integer default is passed as its string form, so a missing field returns that
            ' number; an empty stored value returns 0.
            Dim strTest As String = Field(Name, DefaultValue)
            If strTest.Length = 0 Then Return 0 Else Return CInt(strTest)
        End Get
        Set(ByVal value As Integer)
            ' Zero is stored as "", matching how the getter maps "" back to 0.
            If value = 0 Then
                Field(Name) = ""
            Else
                Field(Name) = value.ToString()
            End If
        End Set
    End Property

    Public Property Float(ByVal Name As String, Optional ByVal DefaultValue As Double = 0) As Double
        Get
            ' Written and read with the invariant culture, so a file reads back the same under any
            ' decimal separator.
            Return Double.Parse(Field(Name, DefaultValue.ToString(Globalization.CultureInfo.InvariantCulture)), Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As Double)
            Field(Name) = value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property

    Public Property DateTimeValue(ByVal Name As String) As Date
        Get
            Dim d As Date
            Try
                ' A missing field gives "", which fails to parse and lands in the catch.
                Dim sD As String = Field(Name)
                d = Date.Parse(sD, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                ' Any value that fails to parse yields the OLE Automation zero date, not an
                ' exception.
                d = Date.FromOADate(0)
            End Try
            Return d
        End Get
        Set(ByVal value As Date)
            Try
                Field(Name) = value.ToString(Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Field(Name) = Date.FromOADate(0).ToString(Globalization.CultureInfo.InvariantCulture)
            End Try
        End Set
    End Property

    Public Property DateTime(ByVal Name As String) As Date
        Get
            Dim sDate As String = Field(Name)
            ' An empty or missing field returns Nothing, which for Date is the type's default
            ' value.
            If sDate.Length = 0 Then Return Nothing Else Return Convert.ToDateTime(Field(Name), Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As Date)
            Field(Name) = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property

    Public Property [Str](ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
        Get
            Return Field(Name, DefaultValue)
        End Get
        Set(ByVal value As String)
            Field(Name) = value
        End Set
    End Property

    Public Property Collection(ByVal CollectionName As String) As clsCollection(Of String)
        Get
            ' Reading a list that does not exist creates it empty and registers its name, so a
            ' read alone makes HasData true.
            If Not colCollections.Contains(CollectionName) Then
                colCollections.Add(New clsCollection(Of String), CollectionName)
                colCollectionNames.Add(CollectionName, CollectionName)
            End If
            Return colCollections.ByKey(CollectionName)
        End Get
        Set(ByVal value As clsCollection(Of String))
            Try
                ' Replaces the stored list object with the one given; the name is registered only
                ' once.
                If colCollections.ContainsKey(CollectionName) Then colCollections.Remove(CollectionName)
                If Not colCollectionNames.Contains(CollectionName) Then colCollectionNames.Add(CollectionName, CollectionName)
                colCollections.Add(value, CollectionName)
            Catch ex As Exception
                Throw ex
            End Try
        End Set
    End Property

    Public Sub AddToCollection(ByVal CollectionName As String, ByVal Value As String, ByVal Key As String)
        Dim col As clsCollection(Of String)
        col = Collection(CollectionName)
        Try
            ' A keyed add replaces any item under the same key instead of failing on a duplicate.
            If col.ContainsKey(Key) Then col.Remove(Key)
            col.Add(Value, Key)
            ' Re-adds the same list object under its name; output order is unaffected because
            ' DataAsXML follows colCollectionNames.
            colCollections.Remove(CollectionName)
            colCollections.Add(col, CollectionName)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub AddToCollection(ByVal CollectionName As String, ByVal Value As String)
        Dim col As clsCollection(Of String)
        col = Me.Collection(CollectionName)
        Try
            ' Removes one earlier equal value first, so the value moves to the end; if it appeared
            ' twice, only the last copy found is removed.
            Me.RemoveFromCollection(CollectionName, Value)
            col.Add(Value)
            colCollections.Remove(CollectionName)
            colCollections.Add(col, CollectionName)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Function IndexInCollection(ByVal cCol As clsCollection(Of String), ByVal Value As String) As Integer
        Dim iCount As Integer
        Try
            ' Walks item positions from Count down to 1, so the last match wins; for items a, b, a
            ' and value "a" it returns 3.
            For iCount = cCol.Count To 1 Step -1
                If cCol.Item(iCount) = Value Then Return iCount
            Next iCount
        Catch ex As Exception
            Throw ex
        End Try
        ' -1 means no item matched.
        Return -1
    End Function


    Public Function CountFieldsStartingWith(ByVal Prefix As String) As Integer
        Dim iCount As Integer

        For Each f As clsField In colFields
            ' The match ignores case under the current culture, so prefix "tag" matches "Tags".
            If f.Name.StartsWith(Prefix, StringComparison.CurrentCultureIgnoreCase) Then iCount += 1
        Next
        Return iCount
    End Function
    Public Function FieldsStartingWith(ByVal Prefix As String) As clsField()
        ' Counts first so the result array can be sized exactly, then fills it in a second pass
        ' over the same order.
        Dim iCount As Integer = Me.CountFieldsStartingWith(Prefix)
        ' Returns Nothing rather than an empty array when no field matches.
        If iCount = 0 Then Return Nothing
        Dim ans(iCount - 1) As clsField
        iCount = 0
        For Each f As clsField In colFields
            If f.Name.StartsWith(Prefix, StringComparison.CurrentCultureIgnoreCase) Then
                ans(iCount) = f
                iCount += 1
            End If
        Next
        Return ans
    End Function

    Public Function RemoveFromCollection(ByVal CollectionName As String, ByVal Value As String) As Boolean
        Dim ans As Boolean = False
        Try
            ' Going through Collection creates and registers the list if it is missing.
            Dim col As clsCollection(Of String) = Me.Collection(CollectionName)
            Dim iIndex As Integer = IndexInCollection(col, Value)
            ' List items are kept in their collection, not in Fields.
            If iIndex >= 0 Then
                ' iIndex is the 1-based position found by IndexInCollection.
                col.Remove(iIndex)
                ans = True
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return ans
    End Function

    Public Sub EraseAllFromCollection(ByVal CollectionName As String)
        Dim col As clsCollection(Of String) = Nothing
        Try
            col = New clsCollection(Of String)
            ' The name list is not touched, so the list is written by DataAsXML only if its name
            ' was already registered; errors here are swallowed.
            colCollections.Remove(CollectionName)
            colCollections.Add(col, CollectionName)
        Catch ex As Exception
        End Try

    End Sub

    Public Property Field(ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
        Get
            ' A field set to "" still exists, so it returns "" rather than DefaultValue.
            If colFields.Contains(Name) Then Return colFields.Item(Name).Value Else Return DefaultValue
        End Get
        Set(ByVal value As String)
            Dim f As clsField
            If colFields.Contains(Name) Then
                f = colFields.Item(Name)
            Else
                f = New clsField
                f.Name = Name
                ' New fields are keyed by name, so Contains and Item find them by that name.
                colFields.Add(f, Name)
            End If
            f.Value = value
        End Set
    End Property

    Public Sub CreateFromXML(ByVal XMLData As String, ByVal ClearFirst As Boolean)

        ' With ClearFirst false, loaded values merge in, replacing fields of the same name and
        ' appending to existing lists.
        If ClearFirst Then Clear()
        Try

            Dim aArray(0) As String
            cXML.ExtractXMLArray(XMLData, OpenTag, CloseTag, "</Field_", aArray)
            Dim s As String
            Dim oField As clsField

            For Each Fld As String In aArray

                If Fld IsNot Nothing Then
                    If Fld.Contains("<Field_") Then

                        oField = New clsField

                        Try
                            s = cXML.Extract(Fld, "<Field_", "</Field_")

                            ' The name is the text before the first ">" and the value everything
                            ' after it, so "Title>Hello" gives name "Title" and value "Hello".
                            oField.Name = Left(s, Instr(s, ">", CompatStd.CompareMethod.Text) - 1)
                            s = Mid(s, Instr(s, ">", CompatStd.CompareMethod.Text) + 1)
                            oField.Value = s

                            ' Empty values are skipped on load. Bool and Int write false and zero
                            ' as "", so skipping them reads back the same as a stored value.
                            If oField.Name.Length > 0 And oField.Value.Length > 0 Then

                                ' A later element with the same name replaces the earlier one.
                                If colFields.Contains(oField.Name) Then colFields.Remove(oField.Name)

                                If Not oField.Name.Contains(ColSuffix) Then
                                    ' this is a field
                                    colFields.Add(oField, oField.Name)
                                Else
                                    ' This is a collection
                                    Dim sCollection As String = oField.Name
                                    Dim cName As String = ExtractCollectionName(sCollection)
                                    ' List items are appended in file order; the index in the
                                    ' element name is not used to place them.
                                    Me.Collection(cName).Add(oField.Value)
                                End If
                            End If
                        Catch ex As Exception
                            ' A bad element is logged and skipped, and the loop goes on with the
                            ' next one.
                            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
                        End Try

                    End If
                End If
            Next

        Catch ex As Exception
            ' Errors outside a single element are logged and the method returns with whatever was
            ' loaded so far.
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    Private Function ExtractCollectionName(ByVal strFieldName As String) As String
        Try
            ' Takes the text before the suffix, so "My_Tags_COLVAR_2" gives "My_Tags". With no
            ' suffix, Substring throws and "" is returned.
            Return strFieldName.Substring(0, strFieldName.IndexOf(ColSuffix))
        Catch ex As Exception
            Return ""
        End Try
    End Function


    Public Function DataAsXML() As String

        Try
            Dim sb As New StringBuilder
            Dim colName As String
            Dim c As clsCollection(Of String)

            sb.AppendLine(vbTab & vbTab & "<Fields>")

            ' Fields are written in collection order, using positions 1 to Count; Nothing or empty
            ' values are left out.
            For i = 1 To colFields.Count()
                With colFields.Item(i)
                    If .Value IsNot Nothing Then
                        If .Value.Length > 0 Then
                            sb.AppendLine(vbTab & vbTab & vbTab & cXML.Enclose(.Value, "Field_" & .Name))
                        End If
                    End If
                End With
            Next

            For i = 1 To colCollectionNames.Count()
                colName = colCollectionNames(i)
                ' Collection is read by name here, so every registered name has a list to write.
                c = Collection(colName)

                With c
                    For n = c.FirstIndex To c.LastIndex
                        ' Each item becomes Field_<list name><ColSuffix><index>, so item 2 of list
                        ' "Tags" is written as Field_Tags_COLVAR_2, which CreateFromXML maps back
                        ' to list "Tags".
                        sb.AppendLine(vbTab & vbTab & vbTab & cXML.Enclose(.Item(n), "Field_" & colName & ColSuffix & n))
                    Next
                End With

            Next

            sb.AppendLine(vbTab & vbTab & "</Fields>")
            Return sb.ToString
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            ' On any failure the error is logged and an empty string is returned instead of a
            ' partial block.
            Return ""
        End Try

    End Function

End Class
End Namespace
