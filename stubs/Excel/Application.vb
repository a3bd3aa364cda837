' Stand-in for Excel with the analyzer add-ins, found by CreateObject("Excel.Application"). It runs
' in the calling process. Workbooks are files that it opens by name; the add-in macros that the
' precalculation runs are answered from their arguments: a launch or logon without a user or
' ticket fails, and a refresh appends the variant and the variable rows to the opened workbook's
' file and returns 1.
<ProgId("Excel.Application")>
Public Class Application
   Private connected As Boolean
   Private traceWriter As Object

   Public Property Visible As Boolean
   Public Property EnableEvents As Boolean = True
   Public ReadOnly Property Workbooks As New Workbooks

   Public ReadOnly Property ActiveWorkbook As Workbook
      Get
         Return Workbooks.Active
      End Get
   End Property

   ''' <summary>An in-process stand-in has no process of its own to end.</summary>
   Public Sub Quit()
      Visible = False
   End Sub

   ''' <summary>Runs a macro given as "addin!macro" or "macro".</summary>
   Public Function Run(Macro As String, ParamArray args() As Object) As Object
      Select Case Macro.Substring(Macro.IndexOf("!"c) + 1)
         Case "GetPid"
            ' no process of its own: 0 leaves KillProc nothing to close
            Return 0
         Case "SetTraceWriter"
            traceWriter = args(0)
            traceWriter.WriteLine("Trace writer set")
            Return Nothing
         Case "SAPBEX0serverLaunch"
            connected = CStr(args(1)) <> ""
            Return If(connected, 1, 0)
         Case "LogOn"
            connected = CStr(args(0)) <> "" OrElse CStr(args(8)) <> ""
            Return connected
         Case "isConnected", "SAPBEXConnected"
            Return connected
         Case "LogOff"
            connected = False
            Return Nothing
         Case "Auto_Close"
            Return Nothing
         Case "AddWorksheet"
            Return ActiveWorkbook.WorkSheets.Add("Variables").Name
         Case "AddVariables"
            Dim rows = CType(args(0), String(,))
            For row = 0 To rows.GetLength(0) - 1
               ActiveWorkbook.Variables.Add(String.Join(" ", Enumerable.Range(0, rows.GetLength(1)).Select(Function(c) rows(row, c))))
            Next
            Return Nothing
         Case "MenuRefreshPrecalc"
            For Each row As DataRow In CType(args(0), DataTable).Rows
               ActiveWorkbook.Variables.Add(String.Join(" ", row.ItemArray))
            Next
            Return Refresh(CStr(args(3)))
         Case "SAPBEXrefresh"
            Return Refresh(CStr(args(3)))
      End Select
      Throw New COMException("Cannot run the macro '" & Macro & "'.")
   End Function

   Private Function Refresh(variantName As String) As Short
      If Not connected Then Return 0
      Dim book = ActiveWorkbook
      Dim lines = New List(Of String) From {"", "variant " & variantName}
      lines.AddRange(book.Variables)
      File.AppendAllText(Path.Combine(book.Path, book.Name), String.Join(vbNewLine, lines) & vbNewLine)
      If traceWriter IsNot Nothing Then traceWriter.WriteLine("Refreshed " & book.Name)
      Return 1
   End Function
End Class
