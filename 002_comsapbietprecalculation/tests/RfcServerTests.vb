''' <summary>
''' Runs the server's RFC functions against one server process that xUnit starts once for the class
''' and shares among its tests, posting each call as XML and checking E_T_MESSAGE and the returned
''' tables. Because the process, its instance dictionary and its trace are shared, each test uses
''' its own session IDs and compares the instance count with the count taken at its start rather
''' than with fixed numbers. Launching helps set up a session before a precalculation or abort, and
''' filtering messages by MSGTY keeps the assertions to one message type.
''' </summary>
Public Class RfcServerTests
   Implements IClassFixture(Of RfcServerProcess)

   Private ReadOnly pServer As RfcServerProcess

   Public Sub New(iServer As RfcServerProcess)
      pServer = iServer
   End Sub

   Private Shared Function Messages(iAnswer As XElement, iType As String) As String()
      Return iAnswer.Element("E_T_MESSAGE").Elements("item").Where(Function(m) m.Element("MSGTY").Value = iType).Select(Function(m) m.Element("TEXT").Value).ToArray()
   End Function

   Private Function Instances() As Integer
      Return CInt(pServer.CallFunction("RS_PREC_GET_SERVER_STATUS").Element("E_S_STATE").Element("CURRENT_INSTANCES").Value)
   End Function

   Private Function Launch(iSession As String, iUser As String) As XElement
      ' GWHOST and GWSERVICE are not sent, so they arrive as empty strings, and the tests expect a
      ' launch with an empty USER to fail.
      Return pServer.CallFunction("RS_PREC_LAUNCH_EXCEL", New XElement("USER", iUser), New XElement("SESSIONID", iSession), New XElement("NEWVERSION", "X"), New XElement("SYSNO", "00"))
   End Function

   <Fact>
   Public Sub LaunchedExcelIsHeldForItsSessionAndAnEmptyUserFails()
      Dim lBefore = Instances()
      Assert.Equal({"Excel launched and connected for session L1"}, Messages(Launch("L1", "BWUSER"), "S"))
      Assert.Equal(lBefore + 1, Instances())
      Assert.Equal("waiting", pServer.CallFunction("RS_PREC_GET_SERVER_STATUS").Element("E_S_STATE").Element("CURRENT_ACTIVITY").Value)

      ' L2 is launched twice, once to check for "S" messages and once for "E". A failed launch
      ' stores no instance, so the count stays at lBefore + 1.
      Assert.Empty(Messages(Launch("L2", ""), "S"))
      Assert.StartsWith("Excel could not connect for session L2", Messages(Launch("L2", ""), "E").Single())
      Assert.Equal(lBefore + 1, Instances())
   End Sub

   <Fact>
   Public Sub MultiRowWorkbookComesBackRefreshedInOrder()
      ' 2886 bytes fill exactly one row. Sending row 2 before row 1 checks that the server sorts
      ' the rows by LINENUMBER.
      Dim lFirst(2885) As Byte
      Call New Random(7).NextBytes(lFirst)
      Dim lSecond = Text.Encoding.ASCII.GetBytes("second row")
      Launch("P1", "BWUSER")

      Dim lAnswer = pServer.CallFunction("RS_PREC_PRECALCULATE", New XElement("I_REQUESTEDTYPE", "E"), New XElement("I_SESSIONID", "P1"), New XElement("I_VARIANT", "VARIANT1"),
         RfcServerProcess.Rows("C_T_BIN_FILE", {"LINENUMBER", 2, "CLUSTR", lSecond.Length, "CLUSTD", Convert.ToBase64String(lSecond)}, {"LINENUMBER", 1, "CLUSTR", 2886, "CLUSTD", Convert.ToBase64String(lFirst)}),
         RfcServerProcess.Rows("I_T_VAR", {"VNAM", "0CALYEAR", "LOW", "2026"}, {"VNAM", "0COMP_CODE_WITH_A_NAME_LONGER_THAN_THIRTY", "LOW", "1000"}))

      Assert.Equal({"Workbook precalculated"}, Messages(lAnswer, "S"))
      Dim lRows = lAnswer.Element("C_T_BIN_FILE").Elements("item").ToArray()
      Assert.Equal({"1", "2"}, lRows.Select(Function(r) r.Element("LINENUMBER").Value))
      Assert.Equal("2886", lRows(0).Element("CLUSTR").Value)
      Dim lBytes = lRows.SelectMany(Function(r) Convert.FromBase64String(r.Element("CLUSTD").Value)).ToArray()
      ' The returned file starts with row 1 and then row 2 of the original, followed by the text
      ' that the refresh appended.
      Assert.Equal(lFirst.Concat(lSecond), lBytes.Take(2886 + lSecond.Length))
      Dim lRefresh = Text.Encoding.ASCII.GetString(lBytes, 2886 + lSecond.Length, lBytes.Length - 2886 - lSecond.Length)
      Assert.Contains("variant VARIANT1", lRefresh)
      Assert.Contains("0CALYEAR", lRefresh)
      ' The variable name is exactly 30 characters here, followed by the separating space, so the
      ' refresh sees it cut to its first 30 characters.
      Assert.Contains("0COMP_CODE_WITH_A_NAME_LONGER_ ", lRefresh)
      Assert.DoesNotContain("THAN_THIRTY", lRefresh)
   End Sub

   <Theory>
   <InlineData("BWUSER", "S", "Workbook precalculated")>
   <InlineData("", "E", "Precalculation failed")>
   Public Sub PrecalculationWithoutLaunchLogsOnByTicket(iUser As String, iType As String, iText As String)
      ' Session "T" & user was never launched, so the server logs on with the ticket rows. With an
      ' empty USER the logon fails and the answer is "Precalculation failed". The 740 function is
      ' called with a LOW value of 250 characters.
      Dim lAnswer = pServer.CallFunction("RS_PREC_PRECALCULATE_740", New XElement("I_REQUESTEDTYPE", "E"), New XElement("I_SESSIONID", "T" & iUser),
         RfcServerProcess.Rows("C_T_BIN_FILE", {"LINENUMBER", 1, "CLUSTR", 3, "CLUSTD", Convert.ToBase64String({1, 2, 3})}),
         RfcServerProcess.Rows("I_T_SERVERPROPERTIES", {"NAME", "USER", "VALUE", iUser}, {"NAME", "SYSNO", "VALUE", "00"}, {"NAME", "CLIENT", "VALUE", "001"}),
         RfcServerProcess.Rows("I_T_VAR", {"VNAM", "0CALMONTH", "LOW", New String("9"c, 250)}))

      Assert.Contains(iText, Messages(lAnswer, iType))
      ' The returned file has rows only on success, because the server clears it before the result
      ' is known.
      Assert.Equal(iType = "S", lAnswer.Element("C_T_BIN_FILE").Elements("item").Any())
   End Sub

   <Fact>
   Public Sub AbortEndsTheSessionsCalculation()
      Launch("A1", "BWUSER")
      Dim lBefore = Instances()
      ' The second abort finds nothing, because the first one removed the instance. Type Q is sent
      ' without any session at all.
      Dim lAbort = Function() pServer.CallFunction("RS_PREC_PRECALCULATE", New XElement("I_REQUESTEDTYPE", "X"), New XElement("I_SESSIONID", "A1"))
      Assert.Equal({"Calculation aborted for session A1"}, Messages(lAbort(), "S"))
      Assert.Equal(lBefore - 1, Instances())
      Assert.Equal({"No calculation to abort for session A1"}, Messages(lAbort(), "E"))
      Assert.Equal({"Requested type Q is not supported"}, Messages(pServer.CallFunction("RS_PREC_PRECALCULATE", New XElement("I_REQUESTEDTYPE", "Q")), "E"))
   End Sub

   <Fact>
   Public Sub TraceIsClearedAndReadAndTheAddInWritesToIt()
      Launch("C1", "BWUSER")
      Assert.Contains("Excel launched and connected for session C1", pServer.CallFunction("RS_PREC_GET_CURRENT_LOG").Element("E_LOG").Value)
      ' With an empty NEWVERSION, the log then shows the "Trace writer set" line, prefixed by "->
      ' ".
      pServer.CallFunction("RS_PREC_LAUNCH_EXCEL", New XElement("USER", "BWUSER"), New XElement("SESSIONID", "C2"), New XElement("NEWVERSION", ""))
      Assert.Contains("-> Trace writer set", pServer.CallFunction("RS_PREC_GET_CURRENT_LOG").Element("E_LOG").Value)
      ' After E_SUBRC "0", the log starts again at "Trace Started", and the lines from session C1
      ' are gone.
      Assert.Equal("0", pServer.CallFunction("RS_PREC_INITIALIZE_LOG").Element("E_SUBRC").Value)
      Dim lLog = pServer.CallFunction("RS_PREC_GET_CURRENT_LOG").Element("E_LOG").Value
      Assert.Contains("Trace Started", lLog)
      Assert.DoesNotContain("session C1", lLog)
   End Sub

   <Fact>
   Public Sub UnknownFunctionIsRefused()
      ' A function that the server does not register is answered with HTTP 404, which WebClient
      ' raises as a WebException.
      Dim lError = Assert.Throws(Of WebException)(Sub() pServer.CallFunction("RS_PREC_UNKNOWN"))
      Assert.Equal(HttpStatusCode.NotFound, CType(lError.Response, HttpWebResponse).StatusCode)
   End Sub
End Class
