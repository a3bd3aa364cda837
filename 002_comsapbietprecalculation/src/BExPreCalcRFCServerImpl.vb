''' <summary>
''' The handlers of the seven RFC functions. Excel instances launched for a session are kept under
''' its session ID until a precalculation of that session uses them.
''' </summary>
Public Class BExPreCalcRFCServerImpl

   ''' <summary>
   ''' The number of workbook bytes put in each row of C_T_BIN_FILE when the calculated workbook is
   ''' split up. For example, 6000 bytes give rows 1 to 3 holding 2886, 2886 and 228 bytes.
   ''' </summary>
   Private Const cLineLength As Integer = 2886
   ''' <summary>
   ''' Holds the instances that RS_PREC_LAUNCH_EXCEL connected, keyed by session ID. Calls can run
   ''' at the same time and all share this dictionary, so every read or change of it is made under
   ''' SyncLock on the dictionary itself.
   ''' </summary>
   Private Shared psInstances As New Dictionary(Of String, BexExcelPrecDll)
   ''' <summary>
   ''' There is one activity text for the whole server, not one per call. Overlapping calls
   ''' overwrite it, and each call sets it back to "waiting" when it ends, so the status shows
   ''' whichever call wrote last.
   ''' </summary>
   Private Shared psActivity As String = "waiting"

   ''' <summary>
   ''' Set by RS_PREC_STOP_RFC_SERVER; Main waits for it.
   ''' </summary>
   Public Shared ReadOnly StopRequested As New Threading.ManualResetEvent(False)

   <RfcServerFunction(Name:="RS_PREC_GET_SERVER_STATUS")>
   Public Shared Sub GetServerStatus(iContext As RfcServerContext, iFunction As IRfcFunction)
      Dim lState = iFunction.GetStructure("E_S_STATE")
      lState.SetValue("CURRENT_ACTIVITY", psActivity)
      ' The count is read under the lock because LaunchExcel and Calculate add and remove entries
      ' from other calls.
      SyncLock psInstances
         lState.SetValue("CURRENT_INSTANCES", psInstances.Count)
      End SyncLock
   End Sub

   <RfcServerFunction(Name:="RS_PREC_LAUNCH_EXCEL")>
   Public Shared Sub LaunchExcel(iContext As RfcServerContext, iFunction As IRfcFunction)
      Dim lMessages As New BICS_PROV_T_MESSAGE
      Dim lInstance As New BexExcelPrecDll
      Dim lMessage As String = ""
      Dim lSessionId = iFunction.GetString("SESSIONID")
      psActivity = "launching Excel for session " & lSessionId
      Try
         ' On success the instance is stored under the session ID and replaces any instance held
         ' before for that ID. On failure nothing is stored, its calculation is aborted and the
         ' text that InitConnection wrote into lMessage is added to the error message.
         If lInstance.InitConnection(iFunction.GetString("SYSNO"), iFunction.GetString("USER"), iFunction.GetString("GWSERVICE"), iFunction.GetString("GWHOST"), lSessionId, iFunction.GetString("NEWVERSION"), lMessage) Then
            SyncLock psInstances
               psInstances(lSessionId) = lInstance
            End SyncLock
            AddMessage(lMessages, "S", "Excel launched and connected for session " & lSessionId)
         Else
            lInstance.Abort_calculation()
            AddMessage(lMessages, "E", "Excel could not connect for session " & lSessionId & ". " & lMessage)
         End If
      Catch ex As Exception
         BExTrace.WriteLine(ex)
         AddMessage(lMessages, "E", ex.Message)
      End Try
      psActivity = "waiting"
      WriteMessages(iFunction, lMessages)
   End Sub

   <RfcServerFunction(Name:="RS_PREC_PRECALCULATE")>
   Public Shared Sub Precalculate(iContext As RfcServerContext, iFunction As IRfcFunction)
      Calculate(iFunction)
   End Sub

   ''' <summary>
   ''' The same as RS_PREC_PRECALCULATE; only the rows of I_T_VAR are wider.
   ''' </summary>
   <RfcServerFunction(Name:="RS_PREC_PRECALCULATE_740")>
   Public Shared Sub Precalculate740(iContext As RfcServerContext, iFunction As IRfcFunction)
      Calculate(iFunction)
   End Sub

   <RfcServerFunction(Name:="RS_PREC_INITIALIZE_LOG")>
   Public Shared Sub InitializeLog(iContext As RfcServerContext, iFunction As IRfcFunction)
      BExTrace.ClearTraceString()
      iFunction.SetValue("E_SUBRC", "0")
   End Sub

   <RfcServerFunction(Name:="RS_PREC_GET_CURRENT_LOG")>
   Public Shared Sub GetCurrentLog(iContext As RfcServerContext, iFunction As IRfcFunction)
      iFunction.SetValue("E_LOG", BExTrace.TraceString)
   End Sub

   <RfcServerFunction(Name:="RS_PREC_STOP_RFC_SERVER")>
   Public Shared Sub StopRfcServer(iContext As RfcServerContext, iFunction As IRfcFunction)
      BExTrace.WriteLine("Stop of the RFC server requested.")
      StopRequested.Set()
   End Sub

   ''' <summary>
   ''' Requested type "X" aborts the session's calculation; "E" calculates the workbook of
   ''' C_T_BIN_FILE with the session's Excel instance, or with a new one logged on by the ticket in
   ''' I_T_SERVERPROPERTIES, and returns the calculated workbook in C_T_BIN_FILE.
   ''' </summary>
   Private Shared Sub Calculate(iFunction As IRfcFunction)
      Dim lMessages As New BICS_PROV_T_MESSAGE
      Dim lSessionId = iFunction.GetString("I_SESSIONID")
      Dim lInstance As BexExcelPrecDll = Nothing
      SyncLock psInstances
         ' The instance is taken out before the requested type is checked. An abort, a calculation
         ' or even an unsupported type therefore ends the session's hold on it, and a second call
         ' for the same session finds nothing; a second abort, for example, reports "No
         ' calculation to abort".
         If psInstances.TryGetValue(lSessionId, lInstance) Then psInstances.Remove(lSessionId)
      End SyncLock

      Select Case iFunction.GetString("I_REQUESTEDTYPE")
         Case BExPrecInstConst.RequestedType.cAbort
            If lInstance Is Nothing Then
               AddMessage(lMessages, "E", "No calculation to abort for session " & lSessionId)
            Else
               lInstance.Abort_calculation()
               AddMessage(lMessages, "S", "Calculation aborted for session " & lSessionId)
            End If
         Case BExPrecInstConst.RequestedType.cExcel
            psActivity = "precalculating " & iFunction.GetString("I_JOBNAME")
            Try
               ' lInstance is Nothing when the session was never launched or was already used.
               ' CalculateWorkbook then makes and logs on its own instance.
               CalculateWorkbook(iFunction, lInstance, lMessages)
            Catch ex As Exception
               BExTrace.WriteLine(ex)
               AddMessage(lMessages, "E", ex.Message)
            End Try
            psActivity = "waiting"
         Case Else
            AddMessage(lMessages, "E", "Requested type " & iFunction.GetString("I_REQUESTEDTYPE") & " is not supported")
      End Select
      WriteMessages(iFunction, lMessages)
   End Sub

   Private Shared Sub CalculateWorkbook(iFunction As IRfcFunction, iInstance As BexExcelPrecDll, iMessages As BICS_PROV_T_MESSAGE)
      Dim lMessage As String = ""
      If iInstance Is Nothing Then
         iInstance = New BexExcelPrecDll
         ' A new instance gets empty connection values and NEWVERSION "X", and is then logged on
         ' with the ticket in the server property rows. A failed logon is only traced; the
         ' calculation still runs and reports its own result.
         iInstance.InitConnection("", "", "", "", iFunction.GetString("I_SESSIONID"), "X", lMessage, False)
         If Not iInstance.SetConnectionTicket(iFunction.GetTable("I_T_SERVERPROPERTIES").ToDataTable("I_T_SERVERPROPERTIES")) Then
            BExTrace.WriteLine("Logon with the ticket failed.")
         End If
      End If

      Dim lBinFile = iFunction.GetTable("C_T_BIN_FILE")
      Dim lFileName = iInstance.FileName()
      Using lStream = IO.File.Create(lFileName)
         ' Rows are written in LINENUMBER order, not in the order they arrive, and only the first
         ' CLUSTR bytes of each row are used (at most CLUSTD's length). For example, row 2 with 10
         ' bytes arriving before row 1 with 2886 bytes gives a 2896-byte file that starts with row
         ' 1.
         For Each lRow In lBinFile.OrderBy(Function(r) r.GetInt("LINENUMBER"))
            lStream.Write(lRow.GetByteArray("CLUSTD"), 0, Math.Min(lRow.GetInt("CLUSTR"), lRow.GetByteArray("CLUSTD").Length))
         Next
      End Using

      Dim lException As Exception = Nothing
      Dim lTrace As String = ""
      Dim lCalculated = iInstance.Calculate(lFileName, iFunction.GetString("I_VARIANT"), iFunction.GetTable("I_T_VAR").ToDataTable("I_T_VAR"), lException, lTrace)
      ' C_T_BIN_FILE is cleared before the result is known, so after a failed calculation it comes
      ' back empty.
      lBinFile.Clear()
      If lCalculated Then
         Dim lBytes = iInstance.GetBytes
         ' An empty workbook runs the loop zero times, so no rows come back, but the message is
         ' still "S".
         For lOffset = 0 To lBytes.Length - 1 Step cLineLength
            ' Each row is sized to the bytes left. In a 6000-byte workbook the last row starts at
            ' offset 5772, so Min(2886, 228) gives 228 bytes, and its LINENUMBER is 5772 \ 2886 +
            ' 1 = 3.
            Dim lLine(Math.Min(cLineLength, lBytes.Length - lOffset) - 1) As Byte
            Array.Copy(lBytes, lOffset, lLine, 0, lLine.Length)
            lBinFile.Append()
            lBinFile.SetValue("LINENUMBER", lOffset \ cLineLength + 1)
            lBinFile.SetValue("CLUSTR", lLine.Length)
            lBinFile.SetValue("CLUSTD", lLine)
         Next
         AddMessage(iMessages, "S", "Workbook precalculated")
      Else
         ' The working file is deleted only here, when the calculation fails.
         iInstance.DeleteFile()
         AddMessage(iMessages, "E", If(lException Is Nothing, "Precalculation failed", lException.Message))
      End If
      ' The calculation's trace comes back as one "I" message per non-empty line. A trace of
      ' Nothing counts as empty, and splitting on both CR and LF keeps CRLF pairs from making
      ' empty entries.
      For Each lLine In If(lTrace, "").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
         AddMessage(iMessages, "I", lLine)
      Next
   End Sub

   Private Shared Sub AddMessage(iMessages As BICS_PROV_T_MESSAGE, iType As String, iText As String)
      BExTrace.WriteLine(iType & ": " & iText)
      ' Only the RFC message text is cut to 220 characters; the trace line keeps the whole text.
      iMessages.Add(New BICS_PROV_MESSAGE With {.MSGTY = iType, .TEXT = Left(iText, 220)})
   End Sub

   Private Shared Sub WriteMessages(iFunction As IRfcFunction, iMessages As BICS_PROV_T_MESSAGE)
      Dim lTable = iFunction.GetTable("E_T_MESSAGE")
      For Each lMessage As BICS_PROV_MESSAGE In iMessages
         lTable.Append()
         ' AddMessage never sets CONTEXT_ID, so the value written here is whatever the message
         ' object holds by default.
         lTable.SetValue("CONTEXT_ID", lMessage.CONTEXT_ID)
         lTable.SetValue("MSGTY", lMessage.MSGTY)
         lTable.SetValue("TEXT", lMessage.TEXT)
      Next
   End Sub

End Class
