''' <summary>
''' The precalculation server started as a program, registered at the connector stand-in's
''' gateway on a free port of this machine.
''' </summary>
Public Class RfcServerProcess
   Implements IDisposable

   Public ReadOnly Process As Process
   Private ReadOnly pUrl As String

   Public Sub New()
      Dim lListener As New Sockets.TcpListener(IPAddress.Loopback, 0)
      lListener.Start()
      Dim lPort = CType(lListener.LocalEndpoint, IPEndPoint).Port
      lListener.Stop()
      pUrl = "http://127.0.0.1:" & lPort & "/PRECALC/"
      Dim lInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BExPreCalcRFCServer.exe") & """ PRECALC 127.0.0.1 " & lPort & " PRECSERVER")
      lInfo.UseShellExecute = False
      lInfo.RedirectStandardOutput = True
      Process = Process.Start(lInfo)
      Do Until Process.StandardOutput.ReadLine().Contains("registered as PRECALC")
      Loop
   End Sub

   ''' <summary>
   ''' Posts the call's values as XML and returns the answer.
   ''' </summary>
   Public Function CallFunction(iName As String, ParamArray iValues() As XElement) As XElement
      Using lClient As New WebClient
         Return XElement.Parse(lClient.UploadString(pUrl & iName, New XElement(iName, iValues).ToString()))
      End Using
   End Function

   Public Shared Function Rows(iName As String, ParamArray iRows()() As Object) As XElement
      Return New XElement(iName, iRows.Select(Function(r) New XElement("item", Enumerable.Range(0, r.Length \ 2).Select(Function(i) New XElement(CStr(r(2 * i)), r(2 * i + 1))))))
   End Function

   Public Sub Dispose() Implements IDisposable.Dispose
      If Not Process.HasExited Then Process.Kill()
   End Sub
End Class
