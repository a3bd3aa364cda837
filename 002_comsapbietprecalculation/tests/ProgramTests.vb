<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests change values under HKEY_CLASSES_ROOT and the static folders of BExFileUtilities,
''' which is why test parallelization is turned off for the assembly.
''' </summary>
Public Class ProgramTests
   Private Const cKey As String = "SAP.BusinessExplorer.Analyzer\BW_PRECALC"

   <Fact>
   Public Sub StopAnswersAndEndsTheProgram()
      Using lServer As New RfcServerProcess
         ' The answer element carries the function's name. The process must then exit within 10
         ' seconds with code 0, which shows that Main returns once the stop is requested.
         Assert.Equal("RS_PREC_STOP_RFC_SERVER", lServer.CallFunction("RS_PREC_STOP_RFC_SERVER", New XElement("IDUMMY", "")).Name.LocalName)
         Assert.True(lServer.Process.WaitForExit(10000))
         Assert.Equal(0, lServer.Process.ExitCode)
      End Using
   End Sub

   <Fact>
   Public Sub ConnectorTraceLevelFromTheRegistryWritesACallTrace()
      Dim lTraceFile = BExFileUtilities.Traces & "\rfc_server_trace.log"
      ' The old trace file is deleted so that the assertion only sees what this run wrote. The
      ' registry value is set before the server process starts, and Finally removes only the
      ' value, not the key.
      File.Delete(lTraceFile)
      Using lKey = Registry.ClassesRoot.CreateSubKey(cKey)
         lKey.SetValue("NCO3_TRACE", 1)
      End Using
      Try
         Using lServer As New RfcServerProcess
            lServer.CallFunction("RS_PREC_GET_SERVER_STATUS")
         End Using
      Finally
         Registry.ClassesRoot.CreateSubKey(cKey).DeleteValue("NCO3_TRACE")
      End Try
      Assert.Contains("PRECALC RS_PREC_GET_SERVER_STATUS", File.ReadAllText(lTraceFile))
   End Sub

   <Fact>
   Public Sub WorkingFileIsNamedOnceAndKeptOnlyWithKeepFiles()
      Dim lInstance As New BexExcelPrecDll
      Dim lName = lInstance.FileName()
      ' The name has 25 digits or capital letters followed by "_0.xls", and a second call to
      ' FileName returns the same name.
      Assert.Matches("SAPBEXPREC[0-9A-Z]{25}_0\.xls$", lName)
      Assert.StartsWith(BExFileUtilities.Workbooks & "\", lName)
      Assert.Equal(lName, lInstance.FileName())
      File.WriteAllText(lName, "workbook")

      Registry.ClassesRoot.CreateSubKey(cKey).SetValue("KEEP_FILES", True)
      Try
         lInstance.DeleteFile()
         ' With KEEP_FILES set, neither DeleteFile nor Dispose removes the file, and the name
         ' stays the same. Once the value is gone, Dispose deletes the file and DeleteFile makes
         ' FileName return a new name.
         BExFileUtilities.Dispose()
         Assert.True(File.Exists(lName))
         Assert.Equal(lName, lInstance.FileName())
      Finally
         Registry.ClassesRoot.CreateSubKey(cKey).DeleteValue("KEEP_FILES")
      End Try

      BExFileUtilities.Dispose()
      Assert.False(File.Exists(lName))
      lInstance.DeleteFile()
      Assert.NotEqual(lName, lInstance.FileName())
   End Sub

   <Fact>
   Public Sub TrustedLocationMovesTheFolders()
      ' BW is pointed under TEMP and emptied first. TRUST "X" makes WorkbookTrusted move the
      ' folders under %BW%, and Finally clears the value and calls it again, so later tests get
      ' the TEMP folders back.
      Environment.SetEnvironmentVariable("BW", Environ("TEMP") & "\trusted")
      If Directory.Exists(Environ("BW")) Then Directory.Delete(Environ("BW"), True)
      Using lKey = Registry.ClassesRoot.CreateSubKey("SAP.BusinessExplorer.Analyzer\ANA_TRUST_XL2010")
         lKey.SetValue("TRUST", "X")
      End Using
      Try
         BExFileUtilities.WorkbookTrusted()
         Assert.Equal(Environ("TEMP") & "\trusted\BW\Analyzer\Workbooks", BExFileUtilities.Workbooks)
         ' a server started on a trusted machine makes its folders there and writes its trace
         Using lServer As New RfcServerProcess
            lServer.CallFunction("RS_PREC_GET_SERVER_STATUS")
         End Using
         Assert.True(File.Exists(BExTrace.TraceFileName))
      Finally
         Using lKey = Registry.ClassesRoot.CreateSubKey("SAP.BusinessExplorer.Analyzer\ANA_TRUST_XL2010")
            lKey.DeleteValue("TRUST")
         End Using
         BExFileUtilities.WorkbookTrusted()
      End Try
      Assert.Equal(Environ("TEMP") & "\BW\Analyzer\Workbooks", BExFileUtilities.Workbooks)
   End Sub
End Class
