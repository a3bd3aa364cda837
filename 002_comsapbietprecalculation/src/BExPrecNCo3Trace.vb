''' <summary>
''' The connector's trace settings: the level from the NCO3_TRACE value of the precalculation key
''' and the folder for its trace files.
''' </summary>
Public Class BExPrecNCo3Trace

   ''' <summary>
   ''' 0, no trace, when the key or the value is missing or not a number.
   ''' </summary>
   Public Shared Function NCo3TraceEvaluation() As Integer
      Dim lKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")
      If lKey Is Nothing Then
         Return 0
      End If
      Try
         Return CInt(lKey.GetValue("NCO3_TRACE", 0))
      Catch ex As Exception
         Return 0
      End Try
   End Function

   Public Shared ReadOnly Property BExTempPath() As String
      Get
         Return BExFileUtilities.Traces
      End Get
   End Property

End Class
