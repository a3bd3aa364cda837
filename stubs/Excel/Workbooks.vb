' Stand-in for Excel's workbooks and worksheets (see Application.vb).
Public Class Workbooks
   Implements IEnumerable

   Private ReadOnly books As New List(Of Workbook)
   Friend Active As Workbook

   Public ReadOnly Property Count As Integer
      Get
         Return books.Count
      End Get
   End Property

   ''' <summary>A workbook by name or by 1-based index, or Nothing.</summary>
   Default Public ReadOnly Property Item(index As Object) As Workbook
      Get
         If TypeOf index Is String Then Return books.Find(Function(b) String.Equals(b.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
         ' An index outside 1 to Count, or a name that is not found, gives Nothing here, where
         ' Excel raises a subscript-out-of-range error.
         Return If(CInt(index) >= 1 AndAlso CInt(index) <= books.Count, books(CInt(index) - 1), Nothing)
      End Get
   End Property

   Public Function Open(FileName As String, Optional UpdateLinks As Object = Nothing) As Workbook
      Dim separator = FileName.LastIndexOfAny(New Char() {"\"c, "/"c})
      ' The file is never read or checked, so a missing file still gives a workbook, where Excel
      ' raises an error.
      Return Adopt(New Workbook(Me, FileName.Substring(separator + 1), FileName.Substring(0, Math.Max(separator, 0))))
   End Function

   Public Function Add() As Workbook
      Return Adopt(New Workbook(Me, "Book" & (books.Count + 1), ""))
   End Function

   Public Sub Close()
      For Each book As Workbook In Me
         book.Close()
      Next
   End Sub

   Friend Sub Remove(book As Workbook)
      books.Remove(book)
      If Active Is book Then Active = books.LastOrDefault()
   End Sub

   Private Function Adopt(book As Workbook) As Workbook
      books.Add(book)
      Active = book
      Return book
   End Function

   ''' <summary>Enumerates a copy, so workbooks may close while they are enumerated.</summary>
   Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return books.ToArray().GetEnumerator()
   End Function
End Class

Public Class Workbook
   Private ReadOnly owner As Workbooks
   Private ReadOnly properties As New Dictionary(Of String, DocumentProperty)
   Friend ReadOnly Variables As New List(Of String)

   Public ReadOnly Property Name As String
   Public ReadOnly Property Path As String
   Public Property Saved As Boolean
   Public ReadOnly Property WorkSheets As New Worksheets

   Friend Sub New(owner As Workbooks, name As String, path As String)
      Me.owner = owner
      Me.Name = name
      Me.Path = path
      properties("Version") = New DocumentProperty With {.Value = GetType(Workbook).Assembly.GetName().Version.ToString()}
      WorkSheets.Add("Sheet1")
   End Sub

   Public ReadOnly Property CustomDocumentProperties(propertyName As String) As DocumentProperty
      Get
         Return properties(propertyName)
      End Get
   End Property

   Public Sub Activate()
      owner.Active = Me
   End Sub

   Public Function RunAutoMacros(which As Integer) As Object
      ' No macro is run here, while Excel runs the workbook's Auto_ macros of the given kind.
      Return Nothing
   End Function

   Public Sub Close(Optional SaveChanges As Object = Nothing)
      owner.Remove(Me)
   End Sub
End Class

Public Class DocumentProperty
   Public Property Value As Object
End Class

Public Class Worksheet
   Public Property Name As String
End Class

Public Class Worksheets
   Inherits List(Of Worksheet)

   Default Public Overloads ReadOnly Property Item(sheetName As String) As Worksheet
      Get
         Return Find(Function(s) s.Name = sheetName)
      End Get
   End Property

   Public Overloads Function Add(sheetName As String) As Worksheet
      Dim sheet As New Worksheet With {.Name = sheetName}
      MyBase.Add(sheet)
      Return sheet
   End Function
End Class
