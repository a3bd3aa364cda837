' Stand-in for the connector library's metadata classes (namespace SAP.Middleware.Connector):
' the layouts of functions, parameters, structures and tables that a server is built from.
Namespace SAP.Middleware.Connector

   ''' <summary>
   ''' Imitates the connector's metadata classes: fields are gathered into structures, tables and
   ''' parameters, parameters into function layouts, and a custom repository keeps these layouts by
   ''' name. A field's Parse turns the text of a call into its value. Only five data types exist
   ''' here, unlike the library's enumeration, which also has types such as DATE, TIME and NUM.
   ''' </summary>
   Public Enum RfcDataType
      [CHAR]
      INT2
      INT4
      [BYTE]
      [STRING]
   End Enum

   Public Enum RfcDirection
      IMPORT
      EXPORT
      CHANGING
      TABLES
   End Enum

   Public Class RfcFieldMetadata
      Public ReadOnly Name As String
      Public ReadOnly DataType As RfcDataType
      ''' <summary>Length in characters (CHAR) or bytes (BYTE).</summary>
      Public ReadOnly NucLength As Integer

      ''' <summary>
      ''' The two offsets are dropped and ucLength is never stored in this stub, unlike the
      ''' library's field metadata, which keeps the non-Unicode and Unicode offsets and lengths.
      ''' </summary>
      Public Sub New(name As String, dataType As RfcDataType, nucLength As Integer, nucOffset As Integer, ucLength As Integer, ucOffset As Integer)
         Me.New(name, dataType, nucLength, ucLength)
      End Sub

      Public Sub New(name As String, dataType As RfcDataType, nucLength As Integer, ucLength As Integer)
         Me.Name = name
         Me.DataType = dataType
         Me.NucLength = nucLength
      End Sub

      ''' <summary>Turns the text of a call into the field's value.</summary>
      Friend Function Parse(text As String) As Object
         Select Case DataType
            Case RfcDataType.BYTE
               Return Convert.FromBase64String(text)
            Case RfcDataType.INT2, RfcDataType.INT4
               Return Integer.Parse(text)
            Case RfcDataType.CHAR
               Return If(text.Length > NucLength, text.Substring(0, NucLength), text)
            Case Else
               Return text
         End Select
      End Function
   End Class

   Public Class RfcStructureMetadata
      Public ReadOnly Name As String
      Public ReadOnly Fields As New List(Of RfcFieldMetadata)

      Public Sub New(name As String)
         Me.Name = name
      End Sub

      Public Sub AddField(field As RfcFieldMetadata)
         Fields.Add(field)
      End Sub
   End Class

   Public Class RfcTableMetadata
      Public ReadOnly Name As String
      Public ReadOnly LineType As RfcStructureMetadata

      Public Sub New(name As String, lineType As RfcStructureMetadata)
         Me.Name = name
         Me.LineType = lineType
      End Sub
   End Class

   Public Class RfcParameterMetadata
      Public ReadOnly Name As String
      Public ReadOnly Direction As RfcDirection
      Public ReadOnly Field As RfcFieldMetadata
      Public ReadOnly [Structure] As RfcStructureMetadata
      Public ReadOnly Table As RfcTableMetadata

      ''' <summary>
      ''' The optional flag is ignored in all three constructors here, unlike the library, which
      ''' records whether a parameter is optional.
      ''' </summary>
      Public Sub New(name As String, dataType As RfcDataType, direction As RfcDirection, [optional] As Boolean)
         Me.Name = name
         Me.Direction = direction
         Field = New RfcFieldMetadata(name, dataType, Integer.MaxValue, Integer.MaxValue)
      End Sub

      Public Sub New(name As String, [structure] As RfcStructureMetadata, direction As RfcDirection, [optional] As Boolean)
         Me.Name = name
         Me.Direction = direction
         Me.Structure = [structure]
      End Sub

      Public Sub New(name As String, table As RfcTableMetadata, direction As RfcDirection, [optional] As Boolean)
         Me.Name = name
         Me.Direction = direction
         Me.Table = table
      End Sub
   End Class

   Public Class RfcFunctionMetadata
      Public ReadOnly Name As String
      Public ReadOnly Parameters As New List(Of RfcParameterMetadata)

      Public Sub New(name As String)
         Me.Name = name
      End Sub

      Public Sub AddParameter(parameter As RfcParameterMetadata)
         Parameters.Add(parameter)
      End Sub
   End Class

   ''' <summary>Function layouts built by the program itself, looked up by name.</summary>
   Public Class RfcCustomRepository
      Private ReadOnly functions As New Dictionary(Of String, RfcFunctionMetadata)

      Public Sub AddFunctionMetadata(metadata As RfcFunctionMetadata)
         functions(metadata.Name) = metadata
      End Sub

      Public Function GetFunctionMetadata(name As String) As RfcFunctionMetadata
         Dim metadata As RfcFunctionMetadata = Nothing
         functions.TryGetValue(name, metadata)
         Return metadata
      End Function
   End Class

End Namespace
