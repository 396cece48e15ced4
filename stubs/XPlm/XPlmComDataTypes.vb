' Replaces the host library XPlmComDataTypes: documents, parameter lists, fields, structures and
' tables that the add-in and the host exchange. All collections are 1-based.
Imports System.Text
Imports System.Xml.Linq

Namespace XPlmComDataTypes

    ''' <summary>
    ''' An in-memory model of named fields, structures, tables of field rows, parameter lists and
    ''' nested documents, with case-insensitive name lookups and enumerators that iterate over a
    ''' snapshot copy of each list. The clone methods route every value through
    ''' CFieldCollection.CloneValue, which deep-copies documents, document collections and CTable
    ''' values and shares all other values as they are. The XmlText module writes a
    ''' Parameter/Document XML form and reads it back, optionally replacing each "{Name}" in plain
    ''' field values from an input field collection; it also builds the indented text that ToString
    ''' returns. CXPlmMultiMapDocumentCollection groups documents by key, and Find returns a cursor
    ''' read with GetHeadElement and then GetNextElement.
    ''' </summary>
    Public Enum SixplmCadSilentOption_eXPL_CAD_OPTION_LOAD_LATEST_ASSUMING_SILENTLOAD
        eXPL_CAD_OPTION_SILENT_LOAD = 0
    End Enum

    Public Interface IField
        Property Name As String
        Property Value As Object
        ReadOnly Property StringValue As String
    End Interface

    Public Class CField
        Implements IField
        Public Property Name As String Implements IField.Name
        Public Property Value As Object Implements IField.Value
        Public ReadOnly Property StringValue As String Implements IField.StringValue
            Get
                If Value Is Nothing Then Return ""
                Return Value.ToString()
            End Get
        End Property
    End Class

    Public Interface IFieldCollection
        Inherits IEnumerable
        Function getItemByName(name As String) As IField
        Function getItemByName2(name As String) As String
        Sub Add(field As IField)
        Sub AddField(name As String, value As Object)
        Sub Update(other As IFieldCollection)
        Sub Update2(field As IField)
        Sub RemoveByName(name As String)
        ReadOnly Property Count As Integer
        Property Attributes As IFieldCollection
        Function clone() As IFieldCollection
    End Interface

    Public Class CFieldCollection
        Implements IFieldCollection
        Private ReadOnly m_Fields As New List(Of IField)

        Public Property Attributes As IFieldCollection Implements IFieldCollection.Attributes

        Public ReadOnly Property Count As Integer Implements IFieldCollection.Count
            Get
                Return m_Fields.Count
            End Get
        End Property

        Public Function getItemByName(name As String) As IField Implements IFieldCollection.getItemByName
            Return m_Fields.Find(Function(f) f IsNot Nothing AndAlso String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The value as text; "" for a missing field.</summary>
        Public Function getItemByName2(name As String) As String Implements IFieldCollection.getItemByName2
            Dim field As IField = getItemByName(name)
            If field Is Nothing Then Return ""
            Return field.StringValue
        End Function

        Public Sub Add(field As IField) Implements IFieldCollection.Add
            If field IsNot Nothing Then m_Fields.Add(field)
        End Sub

        Public Sub AddField(name As String, value As Object) Implements IFieldCollection.AddField
            m_Fields.Add(New CField With {.Name = name, .Value = value})
        End Sub

        ''' <summary>Merges by name: existing fields take the other value, missing ones are added.</summary>
        Public Sub Update(other As IFieldCollection) Implements IFieldCollection.Update
            If other Is Nothing Then Exit Sub
            For Each field As IField In other
                Update2(field)
            Next
        End Sub

        Public Sub Update2(field As IField) Implements IFieldCollection.Update2
            If field Is Nothing Then Exit Sub
            Dim existing As IField = getItemByName(field.Name)
            If existing Is Nothing Then
                m_Fields.Add(field)
            Else
                existing.Value = field.Value
            End If
        End Sub

        Public Sub RemoveByName(name As String) Implements IFieldCollection.RemoveByName
            m_Fields.RemoveAll(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Function clone() As IFieldCollection Implements IFieldCollection.clone
            Dim copy As New CFieldCollection
            For Each field As IField In m_Fields
                copy.AddField(field.Name, CloneValue(field.Value))
            Next
            If Attributes IsNot Nothing Then copy.Attributes = Attributes.clone()
            Return copy
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Fields.ToList().GetEnumerator()
        End Function

        Public Overrides Function ToString() As String
            Return XmlText.DumpFields(Me, 0)
        End Function

        Friend Shared Function CloneValue(value As Object) As Object
            If TypeOf value Is IXPlmDocument Then Return DirectCast(value, IXPlmDocument).clone()
            If TypeOf value Is IXPlmDocumentCollection Then
                Dim copy As New CXPlmDocumentCollection
                For Each doc As IXPlmDocument In DirectCast(value, IXPlmDocumentCollection)
                    copy.Add(doc.clone())
                Next
                Return copy
            End If
            If TypeOf value Is CTable Then Return DirectCast(value, CTable).clone()
            Return value
        End Function
    End Class

    Public Interface IStructure
        Property Name As String
        Property FieldCollection As IFieldCollection
    End Interface

    Public Class CStructure
        Implements IStructure
        Public Property Name As String Implements IStructure.Name
        Public Property FieldCollection As IFieldCollection = New CFieldCollection Implements IStructure.FieldCollection
    End Class

    Public Interface IStructureCollection
        Inherits IEnumerable
        Sub Add(item As IStructure)
        Function getItemByName(name As String) As IStructure
        ReadOnly Property Count As Integer
    End Interface

    Public Class CStructureCollection
        Implements IStructureCollection
        Private ReadOnly m_Items As New List(Of IStructure)

        Public Sub Add(item As IStructure) Implements IStructureCollection.Add
            If item IsNot Nothing Then m_Items.Add(item)
        End Sub

        Public Function getItemByName(name As String) As IStructure Implements IStructureCollection.getItemByName
            Return m_Items.Find(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer Implements IStructureCollection.Count
            Get
                Return m_Items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.ToList().GetEnumerator()
        End Function

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder
            For Each s As IStructure In m_Items
                sb.Append(XmlText.DumpStructure(s, 0))
            Next
            Return sb.ToString()
        End Function
    End Class

    Public Interface IFieldCollectionTable
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Sub Add(row As IFieldCollection)
    End Interface

    Public Class CFieldCollectionTable
        Implements IFieldCollectionTable
        Private ReadOnly m_Rows As New List(Of IFieldCollection)

        Public ReadOnly Property Count As Integer Implements IFieldCollectionTable.Count
            Get
                Return m_Rows.Count
            End Get
        End Property

        Public Sub Add(row As IFieldCollection) Implements IFieldCollectionTable.Add
            m_Rows.Add(row)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Rows.ToList().GetEnumerator()
        End Function
    End Class

    Public Interface ITable
        Property Name As String
        ReadOnly Property FieldCollectionTable As IFieldCollectionTable
    End Interface

    Public Class CTable
        Implements ITable
        Public Property Name As String Implements ITable.Name
        Public ReadOnly Property FieldCollectionTable As IFieldCollectionTable = New CFieldCollectionTable Implements ITable.FieldCollectionTable

        Public Function clone() As CTable
            Dim copy As New CTable With {.Name = Name}
            For Each row As IFieldCollection In FieldCollectionTable
                copy.FieldCollectionTable.Add(row.clone())
            Next
            Return copy
        End Function

        Public Overrides Function ToString() As String
            Return XmlText.DumpTable(Me, 0)
        End Function
    End Class

    Public Interface ITableCollection
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Function getItemByName(name As String) As ITable
        Sub Add(table As ITable)
    End Interface

    Public Class CTableCollection
        Implements ITableCollection
        Private ReadOnly m_Items As New List(Of ITable)

        Public ReadOnly Property Count As Integer Implements ITableCollection.Count
            Get
                Return m_Items.Count
            End Get
        End Property

        Public Function getItemByName(name As String) As ITable Implements ITableCollection.getItemByName
            Return m_Items.Find(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub Add(table As ITable) Implements ITableCollection.Add
            m_Items.Add(table)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.ToList().GetEnumerator()
        End Function
    End Class

    Public Interface IParameterList
        Property FieldCollection As IFieldCollection
        Property StructureCollection As IStructureCollection
        Property TableCollection As ITableCollection
        Function getStructure(name As String) As IStructure
        Function getTable(name As String) As ITable
        Function toXMLString() As String
        Function clone() As IParameterList
    End Interface

    Public Class CParameterList
        Implements IParameterList
        Public Property FieldCollection As IFieldCollection = New CFieldCollection Implements IParameterList.FieldCollection
        Public Property StructureCollection As IStructureCollection = New CStructureCollection Implements IParameterList.StructureCollection
        Public Property TableCollection As ITableCollection = New CTableCollection Implements IParameterList.TableCollection

        Public Function getStructure(name As String) As IStructure Implements IParameterList.getStructure
            If StructureCollection Is Nothing Then Return Nothing
            Return StructureCollection.getItemByName(name)
        End Function

        Public Function getTable(name As String) As ITable Implements IParameterList.getTable
            If TableCollection Is Nothing Then Return Nothing
            Return TableCollection.getItemByName(name)
        End Function

        Public Function toXMLString() As String Implements IParameterList.toXMLString
            Return XmlText.ToXml(Me).ToString()
        End Function

        Public Function clone() As IParameterList Implements IParameterList.clone
            Dim copy As New CParameterList
            If FieldCollection IsNot Nothing Then copy.FieldCollection = FieldCollection.clone() Else copy.FieldCollection = Nothing
            If StructureCollection IsNot Nothing Then
                For Each s As IStructure In StructureCollection
                    copy.StructureCollection.Add(New CStructure With {.Name = s.Name, .FieldCollection = s.FieldCollection?.clone()})
                Next
            End If
            If TableCollection IsNot Nothing Then
                For Each t As ITable In TableCollection
                    copy.TableCollection.Add(CType(CFieldCollection.CloneValue(t), ITable))
                Next
            End If
            Return copy
        End Function

        Public Overrides Function ToString() As String
            Return XmlText.DumpList(Me, 0)
        End Function

        ''' <summary>Reads a parameter list from its XML form (the form toXMLString writes).</summary>
        Public Shared Function FromXml(element As XElement) As CParameterList
            Return XmlText.ReadList(element, Nothing)
        End Function

        ''' <summary>As FromXml; each "{Name}" in a field value takes the value of that input field.</summary>
        Public Shared Function FromXml(element As XElement, input As IFieldCollection) As CParameterList
            Return XmlText.ReadList(element, If(input, New CFieldCollection))
        End Function
    End Class

    Public Interface IXPlmDocument
        Property ParameterList As IParameterList
        Property Children As IXPlmDocumentCollection
        Function clone() As IXPlmDocument
    End Interface

    Public Class CXPlmDocument
        Implements IXPlmDocument
        Public Property ParameterList As IParameterList Implements IXPlmDocument.ParameterList
        Public Property Children As IXPlmDocumentCollection Implements IXPlmDocument.Children

        Public Function clone() As IXPlmDocument Implements IXPlmDocument.clone
            Dim copy As New CXPlmDocument
            If ParameterList IsNot Nothing Then copy.ParameterList = ParameterList.clone()
            If Children IsNot Nothing Then copy.Children = CType(CFieldCollection.CloneValue(Children), IXPlmDocumentCollection)
            Return copy
        End Function

        Public Overrides Function ToString() As String
            Return XmlText.DumpDocument(Me, 0)
        End Function

        Public Function toXMLString() As String
            Return XmlText.ToXml(Me).ToString()
        End Function
    End Class

    Public Interface IXPlmDocumentCollection
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(index As Integer) As IXPlmDocument
        Function getItem(index As Integer) As IXPlmDocument
        Sub Add(doc As IXPlmDocument)
        Sub Remove(index As Integer)
    End Interface

    Public Class CXPlmDocumentCollection
        Implements IXPlmDocumentCollection
        Private ReadOnly m_Items As New List(Of IXPlmDocument)

        Public ReadOnly Property Count As Integer Implements IXPlmDocumentCollection.Count
            Get
                Return m_Items.Count
            End Get
        End Property

        ''' <summary>1-based; Nothing past the end.</summary>
        Default Public ReadOnly Property Item(index As Integer) As IXPlmDocument Implements IXPlmDocumentCollection.Item
            Get
                If index < 1 OrElse index > m_Items.Count Then Return Nothing
                Return m_Items(index - 1)
            End Get
        End Property

        Public Function getItem(index As Integer) As IXPlmDocument Implements IXPlmDocumentCollection.getItem
            Return Item(index)
        End Function

        Public Sub Add(doc As IXPlmDocument) Implements IXPlmDocumentCollection.Add
            m_Items.Add(doc)
        End Sub

        Public Sub Remove(index As Integer) Implements IXPlmDocumentCollection.Remove
            m_Items.RemoveAt(index - 1)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.ToList().GetEnumerator()
        End Function
    End Class

    Public Interface IXPlmMultiMapDocumentCollection
        Function GetHeadElement() As IXPlmDocument
        Function GetNextElement() As IXPlmDocument
    End Interface

    Public Class CXPlmMultiMapDocumentCollection
        Private ReadOnly m_Map As New Dictionary(Of String, List(Of IXPlmDocument))

        Public Sub Add(key As String, doc As IXPlmDocument)
            If Not m_Map.ContainsKey(key) Then m_Map(key) = New List(Of IXPlmDocument)
            m_Map(key).Add(doc)
        End Sub

        Public Function Find(key As String) As IXPlmMultiMapDocumentCollection
            If Not m_Map.ContainsKey(key) Then Return Nothing
            Return New Cursor(m_Map(key))
        End Function

        Private Class Cursor
            Implements IXPlmMultiMapDocumentCollection
            Private ReadOnly m_Docs As List(Of IXPlmDocument)
            Private m_Index As Integer

            Public Sub New(docs As List(Of IXPlmDocument))
                m_Docs = docs
            End Sub

            Public Function GetHeadElement() As IXPlmDocument Implements IXPlmMultiMapDocumentCollection.GetHeadElement
                m_Index = 0
                Return GetNextElement()
            End Function

            Public Function GetNextElement() As IXPlmDocument Implements IXPlmMultiMapDocumentCollection.GetNextElement
                If m_Index >= m_Docs.Count Then Return Nothing
                m_Index += 1
                Return m_Docs(m_Index - 1)
            End Function
        End Class
    End Class

    Public Class CTraverseOptions
        Public Property Filter As CFieldCollection
        Public Property Components As Boolean = True
    End Class

    ''' <summary>The XML form and the text dump shared by the types above.</summary>
    Friend Module XmlText
        Function ToXml(list As IParameterList) As XElement
            Dim e As New XElement("Parameter")
            If list.FieldCollection IsNot Nothing Then e.Add(FieldsToXml(list.FieldCollection))
            If list.StructureCollection IsNot Nothing Then
                For Each s As IStructure In list.StructureCollection
                    e.Add(New XElement("Structure", New XAttribute("Name", If(s.Name, "")), FieldsToXml(s.FieldCollection)))
                Next
            End If
            If list.TableCollection IsNot Nothing Then
                For Each t As ITable In list.TableCollection
                    Dim te As New XElement("Table", New XAttribute("Name", If(t.Name, "")))
                    For Each row As IFieldCollection In t.FieldCollectionTable
                        te.Add(New XElement("Row", FieldsToXml(row)))
                    Next
                    e.Add(te)
                Next
            End If
            Return e
        End Function

        Function ToXml(doc As IXPlmDocument) As XElement
            Dim e As New XElement("Document")
            If doc.ParameterList IsNot Nothing Then e.Add(ToXml(doc.ParameterList))
            If doc.Children IsNot Nothing Then
                For Each child As IXPlmDocument In doc.Children
                    e.Add(ToXml(child))
                Next
            End If
            Return e
        End Function

        Private Function FieldsToXml(fields As IFieldCollection) As List(Of XElement)
            Dim result As New List(Of XElement)
            If fields Is Nothing Then Return result
            For Each f As IField In fields
                Dim fe As New XElement("Field", New XAttribute("Name", If(f.Name, "")))
                If TypeOf f.Value Is IXPlmDocument Then
                    fe.Add(ToXml(DirectCast(f.Value, IXPlmDocument)))
                ElseIf TypeOf f.Value Is IXPlmDocumentCollection Then
                    For Each d As IXPlmDocument In DirectCast(f.Value, IXPlmDocumentCollection)
                        fe.Add(ToXml(d))
                    Next
                ElseIf TypeOf f.Value Is ITable Then
                    Dim holder As New CParameterList
                    holder.TableCollection.Add(DirectCast(f.Value, ITable))
                    fe.Add(ToXml(holder).Elements("Table"))
                Else
                    fe.Add(New XAttribute("Value", f.StringValue))
                End If
                result.Add(fe)
            Next
            Return result
        End Function

        Function ReadList(e As XElement, input As IFieldCollection) As CParameterList
            Dim list As New CParameterList
            list.FieldCollection = ReadFields(e, input)
            For Each se As XElement In e.Elements("Structure")
                list.StructureCollection.Add(New CStructure With {.Name = CStr(se.Attribute("Name")), .FieldCollection = ReadFields(se, input)})
            Next
            For Each te As XElement In e.Elements("Table")
                list.TableCollection.Add(ReadTable(te, input))
            Next
            Return list
        End Function

        Private Function ReadTable(te As XElement, input As IFieldCollection) As CTable
            Dim t As New CTable With {.Name = CStr(te.Attribute("Name"))}
            For Each re As XElement In te.Elements("Row")
                t.FieldCollectionTable.Add(ReadFields(re, input))
            Next
            Return t
        End Function

        Private Function ReadFields(e As XElement, input As IFieldCollection) As CFieldCollection
            Dim fields As New CFieldCollection
            For Each fe As XElement In e.Elements("Field")
                Dim value As Object = If(CStr(fe.Attribute("Value")), "")
                If fe.Element("Table") IsNot Nothing Then
                    value = ReadTable(fe.Element("Table"), input)
                ElseIf fe.Elements("Document").Count() = 1 Then
                    value = ReadDocument(fe.Element("Document"))
                ElseIf fe.Elements("Document").Count() > 1 Then
                    Dim docs As New CXPlmDocumentCollection
                    For Each de As XElement In fe.Elements("Document")
                        docs.Add(ReadDocument(de))
                    Next
                    value = docs
                ElseIf input IsNot Nothing Then
                    value = Text.RegularExpressions.Regex.Replace(CStr(value), "\{(\w+)\}", Function(m) input.getItemByName2(m.Groups(1).Value))
                End If
                fields.AddField(CStr(fe.Attribute("Name")), value)
            Next
            Return fields
        End Function

        Function ReadDocument(e As XElement) As CXPlmDocument
            Dim doc As New CXPlmDocument
            If e.Element("Parameter") IsNot Nothing Then doc.ParameterList = ReadList(e.Element("Parameter"), Nothing)
            If e.Elements("Document").Any() Then
                doc.Children = New CXPlmDocumentCollection
                For Each ce As XElement In e.Elements("Document")
                    doc.Children.Add(ReadDocument(ce))
                Next
            End If
            Return doc
        End Function

        Function DumpFields(fields As IFieldCollection, depth As Integer) As String
            Dim sb As New StringBuilder
            If fields Is Nothing Then Return ""
            For Each f As IField In fields
                If TypeOf f.Value Is IXPlmDocument Then
                    sb.AppendLine(New String(" "c, depth * 2) & f.Name & ":")
                    sb.Append(DumpDocument(DirectCast(f.Value, IXPlmDocument), depth + 1))
                ElseIf TypeOf f.Value Is ITable Then
                    sb.Append(DumpTable(DirectCast(f.Value, ITable), depth))
                Else
                    sb.AppendLine(New String(" "c, depth * 2) & f.Name & " = " & f.StringValue)
                End If
            Next
            Return sb.ToString()
        End Function

        Function DumpStructure(s As IStructure, depth As Integer) As String
            Return New String(" "c, depth * 2) & "[" & s.Name & "]" & Environment.NewLine & DumpFields(s.FieldCollection, depth + 1)
        End Function

        Function DumpTable(t As ITable, depth As Integer) As String
            Dim sb As New StringBuilder
            sb.AppendLine(New String(" "c, depth * 2) & "Table " & t.Name)
            Dim i As Integer = 0
            For Each row As IFieldCollection In t.FieldCollectionTable
                i += 1
                sb.AppendLine(New String(" "c, depth * 2 + 2) & "Row " & i)
                sb.Append(DumpFields(row, depth + 2))
            Next
            Return sb.ToString()
        End Function

        Function DumpList(list As IParameterList, depth As Integer) As String
            Dim sb As New StringBuilder(DumpFields(list.FieldCollection, depth))
            If list.StructureCollection IsNot Nothing Then
                For Each s As IStructure In list.StructureCollection
                    sb.Append(DumpStructure(s, depth))
                Next
            End If
            If list.TableCollection IsNot Nothing Then
                For Each t As ITable In list.TableCollection
                    sb.Append(DumpTable(t, depth))
                Next
            End If
            Return sb.ToString()
        End Function

        Function DumpDocument(doc As IXPlmDocument, depth As Integer) As String
            Dim sb As New StringBuilder(New String(" "c, depth * 2) & "Document" & Environment.NewLine)
            If doc.ParameterList IsNot Nothing Then sb.Append(DumpList(doc.ParameterList, depth + 1))
            If doc.Children IsNot Nothing Then
                For Each child As IXPlmDocument In doc.Children
                    sb.Append(DumpDocument(child, depth + 1))
                Next
            End If
            Return sb.ToString()
        End Function
    End Module

End Namespace
