''' <summary>
''' Starts the precalculation RFC server: program ID, gateway host, gateway service and server
''' name as arguments. It serves until RS_PREC_STOP_RFC_SERVER is called.
''' </summary>
Module BExPreCalcRFCServerMain

   Sub Main(ByVal args() As String)
      BExTrace.Init()
      RfcServerManager.RegisterServerConfiguration(New RfcServerConfiguration(args))
      Dim lServer = RfcServerManager.GetServer(args(3), New Type() {GetType(BExPreCalcRFCServerImpl)}, RfcFunctionMetaDataLookUp.PrepareRfcFunctionMetaData())
      lServer.Start()
      BExTrace.WriteLine("RFC server " & args(3) & " registered as " & args(0) & " at " & args(1) & " " & args(2))

      BExPreCalcRFCServerImpl.StopRequested.WaitOne()
      lServer.Shutdown(False)
      BExFileUtilities.Dispose()
      BExTrace.WriteLine("RFC server stopped.")
   End Sub

End Module
