' Stand-in for the connector library's data access (namespace SAP.Middleware.Connector): the
' values of one call, its structures and its tables, read from and written to the XML of a call.
Imports System.Data

Namespace SAP.Middleware.Connector

   Public Interface IRfcStructure
      Function GetString(name As String) As String
      Function GetInt(name As String) As Integer
      Function GetByteArray(name As String) As Byte()
      Sub SetValue(name As String, value As Object)
   End Interface

   Public Interface IRfcTable
      Inherits IEnumerable(Of IRfcStructure)
      ReadOnly Property RowCount As Integer
      ''' <summary>Adds an empty row; SetValue then fills it.</summary>
      Sub Append()
      Sub SetValue(name As String, value As Object)
      Sub Clear()
      Function ToDataTable(name As String) As DataTable
   End Interface

   Public Interface IRfcFunction
      Function GetString(name As String) As String
      Sub SetValue(name As String, value As Object)
      Function GetStructure(name As String) As IRfcStructure
      Function GetTable(name As String) As IRfcTable
   End Interface

   Friend Class RfcStructure
      Implements IRfcStructure

      Friend ReadOnly Metadata As RfcStructureMetadata
      Private ReadOnly values As New Dictionary(Of String, Object)

      Friend Sub New(metadata As RfcStructureMetadata)
         Me.Metadata = metadata
      End Sub

      Public Function GetString(name As String) As String Implements IRfcStructure.GetString
         ' A name that is not a field gives "" here, and GetInt and GetByteArray give 0 and an
         ' empty array. NCo raises an exception for an unknown name.
         Return If(values.ContainsKey(name), CStr(values(name)), "")
      End Function

      Public Function GetInt(name As String) As Integer Implements IRfcStructure.GetInt
         Return If(values.ContainsKey(name), CInt(values(name)), 0)
      End Function

      Public Function GetByteArray(name As String) As Byte() Implements IRfcStructure.GetByteArray
         Return If(values.ContainsKey(name), CType(values(name), Byte()), New Byte() {})
      End Function

      ''' <summary>
      ''' The value is kept exactly as given, with no conversion to the field's type and no cut to
      ''' its length, while NCo converts the value on SetValue.
      ''' </summary>
      Public Sub SetValue(name As String, value As Object) Implements IRfcStructure.SetValue
         values(name) = value
      End Sub

      Friend Sub Read(element As XElement)
         For Each field In Metadata.Fields
            Dim item = element.Element(field.Name)
            If item IsNot Nothing Then values(field.Name) = field.Parse(item.Value)
         Next
      End Sub

      Friend Function Write(name As String) As XElement
         Dim element As New XElement(name)
         For Each field In Metadata.Fields
            If values.ContainsKey(field.Name) Then element.Add(New XElement(field.Name, RfcFunction.Text(values(field.Name))))
         Next
         Return element
      End Function
   End Class

   Friend Class RfcTable
      Implements IRfcTable

      Private ReadOnly metadata As RfcStructureMetadata
      Private ReadOnly rows As New List(Of IRfcStructure)

      Friend Sub New(metadata As RfcStructureMetadata)
         Me.metadata = metadata
      End Sub

      Public ReadOnly Property RowCount As Integer Implements IRfcTable.RowCount
         Get
            Return rows.Count
         End Get
      End Property

      Public Sub Append() Implements IRfcTable.Append
         rows.Add(New RfcStructure(metadata))
      End Sub

      Public Sub SetValue(name As String, value As Object) Implements IRfcTable.SetValue
         rows(rows.Count - 1).SetValue(name, value)
      End Sub

      Public Sub Clear() Implements IRfcTable.Clear
         rows.Clear()
      End Sub

      Public Function ToDataTable(name As String) As DataTable Implements IRfcTable.ToDataTable
         Dim table As New DataTable(name)
         For Each field In metadata.Fields
            ' Every field type other than BYTE and CHAR gets an Integer column here, where NCo's
            ' ToDataTable gives types such as FLOAT and BCD their own .NET types.
            table.Columns.Add(field.Name, If(field.DataType = RfcDataType.BYTE, GetType(Byte()), If(field.DataType = RfcDataType.CHAR, GetType(String), GetType(Integer))))
         Next
         For Each row As RfcStructure In rows
            table.Rows.Add(metadata.Fields.Select(Function(f) If(f.DataType = RfcDataType.BYTE, CObj(row.GetByteArray(f.Name)), If(f.DataType = RfcDataType.CHAR, CObj(row.GetString(f.Name)), row.GetInt(f.Name)))).ToArray())
         Next
         Return table
      End Function

      Public Function GetEnumerator() As IEnumerator(Of IRfcStructure) Implements IEnumerable(Of IRfcStructure).GetEnumerator
         Return rows.GetEnumerator()
      End Function

      Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
         Return GetEnumerator()
      End Function

      Friend Sub Read(element As XElement)
         For Each item In element.Elements("item")
            Append()
            CType(rows(rows.Count - 1), RfcStructure).Read(item)
         Next
      End Sub

      Friend Function Write(name As String) As XElement
         Return New XElement(name, rows.Select(Function(r) CType(r, RfcStructure).Write("item")))
      End Function
   End Class

   ''' <summary>One call of a function: its scalar values, structures and tables.</summary>
   Friend Class RfcFunction
      Implements IRfcFunction

      Friend ReadOnly Metadata As RfcFunctionMetadata
      Private ReadOnly values As New Dictionary(Of String, Object)

      Friend Sub New(metadata As RfcFunctionMetadata)
         Me.Metadata = metadata
         For Each parameter In metadata.Parameters
            If parameter.Table IsNot Nothing Then values(parameter.Name) = New RfcTable(parameter.Table.LineType)
            If parameter.Structure IsNot Nothing Then values(parameter.Name) = New RfcStructure(parameter.Structure)
         Next
      End Sub

      Public Function GetString(name As String) As String Implements IRfcFunction.GetString
         ' As in RfcStructure, an unknown parameter name gives "" here, where NCo raises an
         ' exception.
         Return If(values.ContainsKey(name), CStr(values(name)), "")
      End Function

      Public Sub SetValue(name As String, value As Object) Implements IRfcFunction.SetValue
         values(name) = value
      End Sub

      Public Function GetStructure(name As String) As IRfcStructure Implements IRfcFunction.GetStructure
         Return CType(values(name), IRfcStructure)
      End Function

      Public Function GetTable(name As String) As IRfcTable Implements IRfcFunction.GetTable
         Return CType(values(name), IRfcTable)
      End Function

      ''' <summary>Takes the import, changing and table values that the call sends.</summary>
      Friend Sub Read(callElement As XElement)
         For Each parameter In Metadata.Parameters
            Dim element = callElement.Element(parameter.Name)
            If element Is Nothing OrElse parameter.Direction = RfcDirection.EXPORT Then Continue For
            If parameter.Table IsNot Nothing Then
               CType(values(parameter.Name), RfcTable).Read(element)
            ElseIf parameter.Structure IsNot Nothing Then
               CType(values(parameter.Name), RfcStructure).Read(element)
            Else
               values(parameter.Name) = parameter.Field.Parse(element.Value)
            End If
         Next
      End Sub

      ''' <summary>The export, changing and table values of the answer.</summary>
      Friend Function Write() As XElement
         Dim answer As New XElement(Metadata.Name)
         For Each parameter In Metadata.Parameters.Where(Function(p) p.Direction <> RfcDirection.IMPORT)
            If parameter.Table IsNot Nothing Then
               answer.Add(CType(values(parameter.Name), RfcTable).Write(parameter.Name))
            ElseIf parameter.Structure IsNot Nothing Then
               answer.Add(CType(values(parameter.Name), RfcStructure).Write(parameter.Name))
            ElseIf values.ContainsKey(parameter.Name) Then
               answer.Add(New XElement(parameter.Name, Text(values(parameter.Name))))
            End If
         Next
         Return answer
      End Function

      Friend Shared Function Text(value As Object) As String
         Return If(TypeOf value Is Byte(), Convert.ToBase64String(CType(value, Byte())), CStr(value))
      End Function
   End Class

End Namespace
