' Drives a hidden, out-of-process Excel instance through late-bound COM calls to precalculate a
' workbook. It starts Excel, loads one of two add-ins and connects either directly or later
' through a logon ticket. It then opens the workbook at FileName(), runs a refresh macro, shuts
' Excel down and kills its process. Callers run InitConnection first, then SetConnectionTicket
' when InitConnection was told not to connect, then Calculate, and GetBytes to read the result
' file once. pOldWorkbook, set in InitConnection, chooses between sapbexp.xla and BExAnalyzer.xla
' macros in every later call, while named semaphores and two timers coordinate Excel creation,
' add-in loading and timeouts.
Option Explicit On

Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices
Imports com.sap.bi.et.precalculation.com.sap.bi.et.common


Public Class BexExcelPrecDll

    Private pPath As String
    Private pHandle As Integer
    ''' <summary>
    ''' Process id of this Excel instance, reported by an add-in macro in InitConnection; zero means
    ''' there is nothing to kill.
    ''' </summary>
    Private pPid As Integer
    Private pBytes As Byte()
    ''' <summary>
    ''' True when InitConnection got anything other than "X" as iNewVersion; selects sapbexp.xla
    ''' macros, otherwise BExAnalyzer.xla macros.
    ''' </summary>
    Private pOldWorkbook As Boolean = False
    ''' <summary>
    ''' Generated lazily by FileName() and cleared by DeleteFile, so the next FileName() call
    ''' produces a new name.
    ''' </summary>
    Private pFileName As String
    Private Const cExcel As String = "Excel.Application"
    Private Const cSAPBEXp As String = "sapbexp.xla"
    Private Const cBExAnalyzer As String = "BExAnalyzer.xla"
    Private pExtension As String = "xls"
    Private pExcelApp As Object
    Private Const cTrue As String = "X"
    Private pcreateThreadname As String
    Private pFileSize As Integer = 0
    'Timeout related properties and methods - start
    Private pTimeout As Integer = 0
    Private pTimeoutCounter As Integer = 0
    Private pTimeoutReached As Boolean = False
    Private pTimer As System.Timers.Timer
    'Timeout related properties and methods - end
    'Connection with ticket related properties - start
    Private pConnectionViaTicket As Boolean = False
    Private pTicketConnected As Boolean = False

    ''' <summary>
    ''' Logon timeout in milliseconds, read from LOGON_TIMEOUT; the logon timer adds 30000 per
    ''' 30-second tick.
    ''' </summary>
    Private pTimeout_logon As Integer = 0
    Private pTimeoutCounter_logon As Integer = 0
    Private pTimeoutReached_logon As Boolean = False
    Private pTimer_logon As System.Timers.Timer

    ''' <summary>
    ''' System-wide semaphore names, so instances in other processes also wait for each other while
    ''' creating Excel or loading an add-in.
    ''' </summary>
    Private Const cBExPrecalc_CreateObject As String = "BExPrecalc_CreateObject"
    Private Const cBExPrecalc_LoadAddin As String = "BExPrecalc_LoadAddin"

    <DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId", ExactSpelling:=True, SetLastError:=True, CharSet:=CharSet.Ansi)>
    Public Shared Function GetWindowThreadProcessId(ByVal hwnd As Long, ByRef lpdwProcessId As Long) As Long
    End Function
    ''' <summary>
    ''' Shared string used as the SyncLock target in KillProc, so kills from all instances and from
    ''' timer threads run one at a time.
    ''' </summary>
    Private Shared psLockExcel As String = "LockExcel"
    Private Shared psLockMe As String = "LockMe"

    ''' <summary>
    ''' Marks each workbook as saved first so Close and Quit do not stop on a save prompt in an
    ''' invisible Excel; KillProc then ends the process if Quit did not. Any failure is only traced.
    ''' </summary>
    Public Sub Abort_calculation()
        'use this code to stop execution
        Try
            'obtain a workbook
            For Each lWorkbook In ExcelApp.workbooks
                'stop nonsaving popups
                lWorkbook.saved = True
            Next

            ExcelApp.Workbooks.Close()
            ExcelApp.Quit()


            KillProc()
        Catch ex As Exception
            BExTrace.WriteLine(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The result is True only when the refresh macro returned 1; eException and eTrace carry the
    ''' failure and the macro's trace text.
    ''' </summary>
    Public Function Calculate(iFilename As String, iVariant As String, iVarTable As DataTable, ByRef eException As Exception, ByRef eTrace As String) As Boolean
        Return StartCalc(eException, eTrace, iVariant, iVarTable)
    End Function


    ''' <summary>
    ''' Deletion is skipped when KEEP_FILES under the BW_PRECALC registry key is true, and pFileName
    ''' then stays set; a value that fails CBool is ignored and the file is deleted.
    ''' </summary>
    Public Sub DeleteFile()
        'Check if we should keep the file. In debug mode, we will keep the workbook when the registry entry is present.
        Dim laKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")
        If laKey IsNot Nothing Then
            Try
                If CBool(laKey.GetValue("KEEP_FILES", False)) Then
                    Exit Sub
                End If
            Catch ex As Exception
            End Try
        End If

        ' A failed delete is only traced; pFileName is cleared either way, so the next FileName()
        ' call generates a fresh name.
        Try
            'now we can delete the file
            BExFileUtilities.Delete(FileName)

        Catch ex As Exception
            'nop - not bad enough to stop the process
            Trace.WriteLine("BExExcePrecDll.DeleteFile: " & ex.Message & " (" & FileName() & ")")
            Trace.Flush()
        End Try
        pFileName = ""
    End Sub
    'Get ExcelApplication
    Public ReadOnly Property ExcelApp() As Object
        Get
            ' Set on every access, so conversions on this thread use en-US formats whatever the
            ' machine locale.
            System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

            If pExcelApp Is Nothing Then
                Dim laExcelLock As Threading.Semaphore = Nothing
                Try
                    ' Every instance opens the same named semaphore with a count of 1, so only one
                    ' process at a time creates an Excel instance.
                    laExcelLock = New Threading.Semaphore(1, 1, cBExPrecalc_CreateObject)
                    laExcelLock.WaitOne()
                    pExcelApp = CreateObject(cExcel)
                    BExTrace.WriteLine("BExExcelPrecDll.ExcelApp: CreateObject for Excel.Application called.")
                    laExcelLock.Release()
                Catch ex As Exception
                    If laExcelLock IsNot Nothing Then
                        laExcelLock.Release()
                    End If
                    Dim liRetryCount As Integer = 0
                    pExcelApp = Nothing
                    Dim liRetryLimit As Integer = 60
                    Dim laKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")
                    If laKey IsNot Nothing Then
                        Try
                            liRetryLimit = CInt(laKey.GetValue("INSTANCE_RETRY_COUNT", 60))
                        Catch exk As Exception
                            liRetryLimit = 60
                        End Try
                    End If

                    ' Example: with INSTANCE_RETRY_COUNT 3, attempts happen at about 1, 2 and 3
                    ' minutes, then the loop gives up.
                    While pExcelApp Is Nothing And liRetryCount < liRetryLimit
                        System.Threading.Thread.Sleep(60000) 'sleep for 1 minute
                        Try
                            liRetryCount += 1
                            If laExcelLock Is Nothing Then
                                laExcelLock = New Threading.Semaphore(1, 1, cBExPrecalc_CreateObject)
                            End If
                            laExcelLock.WaitOne()
                            pExcelApp = CreateObject(cExcel)
                            laExcelLock.Release()

                        Catch exl As Exception
                            If laExcelLock IsNot Nothing Then
                                laExcelLock.Release()
                            End If
                            Dim liProcCount As Integer = 0
                            For Each laProcess In Process.GetProcesses
                                If laProcess.ProcessName = "EXCEL" Then
                                    liProcCount += 1
                                End If
                            Next

                            BExTrace.WriteLine("BExExcelPrecDll.ExcelApp: Failed to create Excel object. Retry: " & liRetryCount)
                            BExTrace.WriteLine("BExExcelPrecDll.ExcelApp: Number of current Excel processes running: " & liProcCount)
                            BExTrace.WriteLine(exl)
                            BExTrace.WriteLineSeparator()


                        End Try
                    End While
                End Try
                If laExcelLock IsNot Nothing Then laExcelLock.Dispose()

                ' After all retries fail the caller gets an exception rather than Nothing.
                If pExcelApp Is Nothing Then
                    Throw New Exception("Failed to create Excel Application")
                End If

                ' Excel stays hidden unless the SHOWEXCEL registry value is true; a value that
                ' cannot be converted also leaves it hidden.
                Dim laKeyBex As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\SAP\BEx")
                If laKeyBex IsNot Nothing Then
                    Try
                        pExcelApp.Visible = CBool(laKeyBex.GetValue("SHOWEXCEL", False))
                    Catch e As System.InvalidCastException
                        pExcelApp.Visible = False
                    Catch e As System.FormatException
                        pExcelApp.Visible = False
                    End Try
                Else
                    pExcelApp.Visible = False
                End If
            End If

            Return pExcelApp
        End Get
    End Property
    'Get FileName to save workbooks
    Public Function FileName() As String
        Dim liCount As Integer
        If pFileName = "" Then
            Do
                pFileName = BExPrecInstConst.cFileNamePrefix & BExGUID.GetGuid25() & "_" & liCount & "." & Extension
                pPath = BExFileUtilities.Workbooks & "\"
                liCount += 1
            Loop While IO.File.Exists(pPath & pFileName)
        End If

        BExFileUtilities.AddFile(pPath & pFileName)
        Return pPath & pFileName
    End Function
    'Get/Set Extension
    Public Property Extension() As String
        Get
            Return pExtension
        End Get
        Set(ByVal value As String)
            pExtension = value
        End Set
    End Property
    'Get/Set FileSize
    Public Property FileSize() As Integer
        Get
            Return pFileSize
        End Get
        Set(ByVal value As Integer)
            pFileSize = value
        End Set
    End Property
    'Get/Set Timeout

    ''' <summary>
    ''' Gets and sets the timeout in minutes
    ''' </summary>
    ''' <value>an integer specifying the amount of minutes</value>
    ''' <returns>the amount of minutes</returns>
    ''' <remarks>zero (0) indicates that there is no timeout</remarks>
    Public Property Timeout() As Integer
        Get
            Return pTimeout
        End Get
        Set(ByVal value As Integer)
            pTimeout = value
        End Set
    End Property

    'Get Raw Bytes from Workbook - file will be read and then deleted
    Public ReadOnly Property GetBytes() As Byte()
        Get
            Dim loFile As IO.FileStream
            loFile = IO.File.OpenRead(FileName)
            Dim laSize As Long = loFile.Length
            Dim laBytes As Byte()
            ReDim laBytes(CInt(laSize) - 1)
            loFile.Read(laBytes, 0, CInt(laSize))
            loFile.Close()
            Me.DeleteFile()
            Return laBytes
        End Get
    End Property

    'Init
    Public Function InitConnection(ByVal iSysno As String, ByVal iUser As String, ByVal iGWService As String, ByVal IGWHost As String, ByVal iSessionid As String, ByVal iNewVersion As String, ByRef eMessage As String, Optional iWithConnection As Boolean = True) As Boolean
        Dim liStart As Integer
        Dim laExcelLock As Threading.Semaphore = Nothing

        If (iNewVersion = cTrue) Then
            pOldWorkbook = False
        Else
            pOldWorkbook = True
        End If

        If pOldWorkbook = True Then
            ' Add sapbexp
            Try
                ' Opens sapbexp.xla only when it is not open yet. Indexing Workbooks by a name
                ' that is not open raises a COMException, and the catch below then opens the
                ' add-in without the semaphore.
                If ExcelApp.workbooks.count = 0 OrElse ExcelApp.workbooks(cSAPBEXp) Is Nothing Then
                    BExTrace.WriteLine("Trying to open """ & AppDomain.CurrentDomain.BaseDirectory & "\" & cSAPBEXp & """")
                    laExcelLock = New Threading.Semaphore(1, 1, cBExPrecalc_LoadAddin)
                    laExcelLock.WaitOne()
                    BExTrace.WriteLine("Enter semaphore for BExAnalyzer addin")
                    Try
                        ExcelApp.Workbooks.Open(FileName:=AppDomain.CurrentDomain.BaseDirectory & "\" & cSAPBEXp)
                        BExTrace.WriteLine("Exit semaphore for BExAnalyzer addin")
                    Finally
                        laExcelLock.Release()
                        laExcelLock.Dispose()
                    End Try
                    BExTrace.WriteLine("Using Version " & ExcelApp.workbooks(cSAPBEXp).CustomDocumentProperties("Version").value & " of " & cSAPBEXp)
                End If
            Catch ex As System.Runtime.InteropServices.COMException
                ' Error could be thrown if ExcelApp is not initialized.
                BExTrace.WriteLine(ex)
                ExcelApp.Workbooks.Open(FileName:=AppDomain.CurrentDomain.BaseDirectory & "\" & cSAPBEXp)
            End Try
            Try
                If ExcelApp.workbooks(cSAPBEXp) Is Nothing Then
                    Throw New Exception("Precalculation Failed: sapbexp could not be loaded!")
                End If
                ' Hands the add-in a BExTraceWriter so its macros write into this trace; a
                ' COMException here, including a missing add-in, becomes a generic failure.
                ExcelApp.run(cSAPBEXp & "!SetTraceWriter", New BExTraceWriter)
            Catch ex As System.Runtime.InteropServices.COMException
                BExTrace.WriteLine(ex)
                Throw New Exception("Precalculation Failed: sapbexp could not be loaded!")
            End Try

        Else
            Dim lsBexAnalyzerPath As String = ""
            ' The key's default value holds the add-in folder; without the key the app base folder
            ' is used.
            Dim laKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\path")
            If laKey IsNot Nothing Then
                lsBexAnalyzerPath = CType(laKey.GetValue("", AppDomain.CurrentDomain.BaseDirectory), String)
            Else
                lsBexAnalyzerPath = AppDomain.CurrentDomain.BaseDirectory
            End If

            BExTrace.WriteLine("Trying to open """ & lsBexAnalyzerPath & "\" & cBExAnalyzer & """")
            laExcelLock = New Threading.Semaphore(1, 1, cBExPrecalc_LoadAddin)
            laExcelLock.WaitOne()

            BExTrace.WriteLine("Enter semaphore for BExAnalyzer addin")
            Try
                ' runautomacros(1) runs the add-in's Auto_Open macro, which Excel does not run for
                ' files opened through automation.
                ExcelApp.Workbooks.Open(lsBexAnalyzerPath & "\" & cBExAnalyzer).runautomacros(1)
                BExTrace.WriteLine("Exit semaphore for BExAnalyzer addin")
            Finally
                laExcelLock.Release()
                laExcelLock.Dispose()
            End Try

            BExTrace.WriteLine("Using Version " & ExcelApp.workbooks(cBExAnalyzer).CustomDocumentProperties("Version").value & " of " & cBExAnalyzer)

        End If

        ' Get PID
        If pOldWorkbook Then
            ' Excel reports its own process id so KillProc can later end exactly this instance.
            pPid = CInt(ExcelApp.Run(BExPrecInstConst.cMacroGetPid))
        Else
            pPid = CInt(ExcelApp.Run(BExPrecInstConst.cNewMacroGetPid))
        End If

        BExTrace.WriteLine("PID of Excel process: """ & pPid & """")

        If iWithConnection Then
            ' Performing Connect.
            If pOldWorkbook Then
                liStart = ExcelApp.Run(BExPrecInstConst.cMacroConnection, iSysno, iUser, iGWService, IGWHost, iSessionid)
            Else
                eMessage = "Message: "
                liStart = ExcelApp.Run(BExPrecInstConst.cNewMacroConnection, iSysno, iUser, iGWService, IGWHost, iSessionid, eMessage)
            End If


            ' The connect macros return zero on failure, so any nonzero value counts as connected.
            Return (liStart <> 0)
        Else
            pConnectionViaTicket = True
            Return True
        End If


    End Function

    ''' <summary>
    ''' Does nothing and returns False unless InitConnection ran with iWithConnection False. Rows
    ''' named TICKET_* and TICKET2_* are concatenated in row order into two ticket strings, so split
    ''' ticket parts must arrive in order: TICKET_1 "ab" then TICKET_2 "cd" give "abcd", while
    ''' swapped rows give "cdab".
    ''' </summary>
    Public Function SetConnectionTicket(iParamTable As DataTable) As Boolean
        If pConnectionViaTicket = True Then
            BExTrace.WriteLine("Setting connection with ticket - start")

            Dim lsTicket As String = ""
            Dim lsTicket2 As String = ""
            Dim lsLanguage As String = ""
            Dim lsGwhost As String = ""
            Dim lsClient As String = ""
            Dim lsSysno As String = ""
            Dim lsUser As String = ""
            Dim lsSystem As String = ""
            Dim lsSNCQuality As String = ""
            Dim lsSNCName As String = ""

            Dim laKey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")
            If laKey IsNot Nothing Then
                Try
                    ' A value of 0 fails the CBool check and turns the timeout off; a missing
                    ' value reaches CInt(""), which throws and is swallowed, leaving
                    ' pTimeout_logon unchanged.
                    If CBool(laKey.GetValue("LOGON_TIMEOUT", True)) Then
                        pTimeout_logon = CInt(laKey.GetValue("LOGON_TIMEOUT", ""))

                    Else
                        pTimeout_logon = 0
                    End If
                    BExTrace.WriteLine("LOGON_TIMEOUT. - " & pTimeout_logon)
                Catch ex As Exception
                End Try
            End If

            For Each lRow As DataRow In iParamTable.Rows
                If lRow("NAME").StartsWith("TICKET_") Then
                    lsTicket &= lRow("VALUE")
                ElseIf lRow("NAME").StartsWith("TICKET2_") Then
                    lsTicket2 &= lRow("VALUE")
                Else
                    Select Case lRow("NAME")
                        Case "LANGUAGE"
                            lsLanguage = lRow("VALUE")
                        Case "GWHOST"
                            lsGwhost = lRow("VALUE")
                        Case "CLIENT"
                            lsClient = lRow("VALUE")
                        Case "SYSNO"
                            lsSysno = lRow("VALUE")
                        Case "USER"
                            lsUser = lRow("VALUE")
                        Case "SYSTEM"
                            lsSystem = lRow("VALUE")
                        Case "SNCQUALITY"
                            lsSNCQuality = lRow("VALUE")
                        Case "SNCNAME"
                            lsSNCName = lRow("VALUE")
                    End Select
                End If
            Next

            ' LogOn runs with a new empty workbook active, which is closed unsaved afterwards.
            Dim loWorkBook = ExcelApp.Workbooks.Add
            loWorkBook.Activate()



            ' OnTimeoutReached_logon adds 30000 per tick and compares the total with
            ' pTimeout_logon. Example: 90000 is reached on the third tick, about 90 seconds after
            ' the start.
            If pTimeout_logon > 0 Then
                pTimer_logon = New System.Timers.Timer
                AddHandler pTimer_logon.Elapsed, AddressOf OnTimeoutReached_logon

                pTimer_logon.Interval = 30000 '30 secs
                pTimer_logon.Enabled = True
                pTimer_logon.Start()
            End If


            Try
                ' Uses pExcelApp directly, so Excel must already exist from InitConnection.
                ' Integer.Parse throws on a missing or non-numeric SYSNO, and the timer is stopped
                ' before any exception is rethrown.
                pTicketConnected = CBool(pExcelApp.Run("LogOn", lsUser, lsSystem, lsGwhost, Integer.Parse(lsSysno), lsClient, lsLanguage, lsSNCName, lsSNCQuality, lsTicket, "", True, lsTicket2))
            Catch
                If Not pTimer_logon Is Nothing Then pTimer_logon.Stop()
                Throw
            End Try

            BExTrace.WriteLine("Setting connection with ticket - end with " & pTicketConnected)

            ' Closing the helper workbook is best effort; a failure here does not change the
            ' result.
            Try
                loWorkBook.Saved = True
                loWorkBook.Close()
            Catch ex As Exception

            End Try

            If Not pTimer_logon Is Nothing Then
                pTimer_logon.Stop()
            End If

            Return pTicketConnected
        End If

    End Function

    ''' <summary>
    ''' In ticket mode answers from the stored LogOn result. Otherwise it first checks that the
    ''' add-in is still open, treating a COMException as not connected, and then asks the add-in's
    ''' connected macro.
    ''' </summary>
    Public Function IsConnected() As Boolean
        If pConnectionViaTicket Then
            Return pTicketConnected
        Else
            Dim lbConnect As Boolean
            If pOldWorkbook Then
                Try
                    If (ExcelApp.workbooks(cSAPBEXp)) Is Nothing Then
                        Return False
                    End If
                Catch ex As System.Runtime.InteropServices.COMException
                    BExTrace.WriteLine(ex)
                    Return False
                End Try
                ExcelApp.Run(BExPrecInstConst.cMacroConnected, lbConnect)
            Else
                Try
                    If (ExcelApp.workbooks(cBExAnalyzer)) Is Nothing Then
                        Return False
                    End If
                Catch ex As System.Runtime.InteropServices.COMException
                    BExTrace.WriteLine(ex)
                    Return False
                End Try
                lbConnect = CBool(ExcelApp.Run(BExPrecInstConst.cNewMacroConnected))
            End If
            Return lbConnect
        End If


    End Function

    ''' <summary>
    ''' Ends the Excel process in pPid. A pid of 0, or one with no running process, returns True at
    ''' once. After a kill attempt pPid is set to 0, so a second call, for example from a timer and
    ''' then from StartCalc, returns immediately; only an unexpected failure returns False.
    ''' </summary>
    Public Function KillProc() As Boolean
        Dim laProcess As New Process

        SyncLock psLockMe
            Try
                If pPid = 0 Then
                    Return True
                End If

                Try
                    laProcess = Process.GetProcessById(pPid)
                Catch exa As ArgumentException
                    BExTrace.WriteLine("KillProc: no process found with pid:" & pPid)
                    Return True
                End Try

                If Not laProcess Is Nothing Then

                    ' CloseMainWindow asks Excel to close; a process still running a second later,
                    ' such as a hung Excel, is killed. Close releases only this Process handle.
                    laProcess.CloseMainWindow()
                    If Not laProcess.WaitForExit(1000) Then laProcess.Kill()
                    laProcess.Close()
                    System.Threading.Thread.Sleep(1000)
                    laProcess.Refresh()
                End If

                pPid = 0
                Return True
            Catch ex As Exception
                BExTrace.WriteLine(ex)
                pPid = 0
                Return False
            End Try
        End SyncLock
    End Function
    'Prepare Variables
    Private Sub PrepareVariables(iDataTable As DataTable, ByRef iTrace As String)
        BExTrace.WriteLine("Calling PrepareVariables.")
        If iDataTable IsNot Nothing Then
            If iDataTable.Rows.Count > 0 Then
                BExTrace.WriteLine(iDataTable.Rows.Count & " variables in data table.")

                Dim laSheet As String
                laSheet = ExcelApp.run("SAPBEXP.xla!AddWorksheet")
                ExcelApp.activeworkbook.worksheets(laSheet)
                BExTrace.WriteLine("Sheet " & laSheet & " added.")
                Dim liRowCounter As Integer = 0

                Dim laVariables As String(,)
                laVariables = New String(iDataTable.Rows.Count - 1, iDataTable.Columns.Count - 1) {}

                For Each laRow As DataRow In iDataTable.Rows
                    Dim laExprItem As String = ""
                    For liItemCount = 0 To iDataTable.Columns.Count - 1
                        laVariables(liRowCounter, liItemCount) = laRow(liItemCount)
                        laExprItem = laExprItem & """" & laRow(liItemCount) & """ "
                    Next
                    BExTrace.WriteLine("Variable-" & liRowCounter & ": " & laExprItem)
                    iTrace &= "Variable-" & liRowCounter & ": " & laExprItem & vbNewLine
                    liRowCounter += 1
                Next
                If liRowCounter > 0 Then
                    ExcelApp.run("SAPBEXP.xla!AddVariables", laVariables)
                    BExTrace.WriteLine("AddVariables called.")
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Without a live connection, Excel is closed and killed and eTrace says so, without setting
    ''' eException. Otherwise the workbook is opened, refreshed, and Excel is shut down and killed
    ''' on both success and failure.
    ''' </summary>
    Private Function StartCalc(ByRef eException As Exception, ByRef eTrace As String, iVariant As String, Optional iVarTable As DataTable = Nothing) As Boolean
        Dim liRC As Short
        Dim lsTrace As String = "Trace: "
        Try

            If Not (IsConnected()) Then
                For Each laWorkbook In ExcelApp.workbooks
                    laWorkbook.saved = True
                    laWorkbook.close()
                Next
                ExcelApp.Quit()

                KillProc()
                eTrace = "Connection was not passed to Excel"
                Return False
            End If

            ' One tick per minute, counted by OnTimeoutReached against Timeout. Example: with
            ' Timeout 3, Excel is killed on the third tick, the Excel call in progress fails, and
            ' the catch below reports a BExPrecalcTimeoutException.
            If Timeout > 0 Then
                pTimer = New System.Timers.Timer
                AddHandler pTimer.Elapsed, AddressOf OnTimeoutReached

                pTimer.Interval = 60000
                pTimer.Enabled = True
                pTimer.Start()
            End If

            BExTrace.WriteLine("Opening workbook: " & FileName())

            ' Events are off only while opening, so the workbook's open handlers do not run, and
            ' UpdateLinks False keeps Open from updating external links; the earlier setting is
            ' restored.
            Dim lbEnableEvents As Boolean = CBool(ExcelApp.EnableEvents)
            ExcelApp.EnableEvents = False
            Dim loWorkBook As Object = ExcelApp.Workbooks.Open(FileName:=FileName(), UpdateLinks:=False)
            ExcelApp.EnableEvents = lbEnableEvents

            'Fix for Note 1112060
            BExTrace.WriteLine("Workbook " & FileName() & " opened.")


            If pOldWorkbook = True Then
                ' Refreshing - // fails => reruns ( 5 times ) on COMExceptions
                Dim liIndex As Integer
                Dim laTempVariant As String = ""
                ' Variables must be on the workbook before the refresh. Their trace text is
                ' prepended to the refresh macro's trace.
                PrepareVariables(iVarTable, laTempVariant)
                BExTrace.WriteLine("PrepareVariables called.")
                ' Up to five tries 5 seconds apart, only on COMException; if all fail, liRC stays
                ' 0 and the result is False. Other exceptions go to the outer catch.
                For liIndex = 1 To 5
                    Try
                        BExTrace.WriteLine("Calling refresh sapbexp.xla!SAPBEXrefresh")
                        liRC = ExcelApp.Run(BExPrecInstConst.cMacroRefresh, True, Nothing, True, iVariant, lsTrace)
                        Exit For
                    Catch ex As System.Runtime.InteropServices.COMException
                        BExTrace.WriteLine("Refresh sapbexp.xla!SAPBEXrefresh failed " & liIndex & " time(s).")
                        System.Threading.Thread.Sleep(5000) 'waiting for 5 seconds
                    End Try
                Next
                lsTrace = laTempVariant & lsTrace
                BExTrace.WriteLine("Refresh sapbexp.xla!SAPBEXrefresh returned with " & liRC & ".")
            Else
                For liIndex = 1 To 5
                    Try
                        BExTrace.WriteLine("Calling refresh BExAnalyzer.xla!MenuRefreshPrecalc")
                        liRC = ExcelApp.Run(BExPrecInstConst.cNewMacroRefresh, iVarTable, FileName(), lsTrace, iVariant)
                        Exit For
                    Catch ex As System.Runtime.InteropServices.COMException
                        BExTrace.WriteLine("Refresh BExAnalyzer.xla!MenuRefreshPrecalc failed " & liIndex & " time(s).")
                        System.Threading.Thread.Sleep(5000) 'waiting for 5 seconds
                    End Try
                Next
                BExTrace.WriteLine("Refresh BExAnalyzer.xla!MenuRefreshPrecalc returned with " & liRC & ".")
            End If

            ' Setting Saved only marks the workbook as unchanged so shutdown does not prompt;
            ' nothing is written to disk here.
            If (liRC = 1) Then
                Try
                    loWorkBook.Saved = True
                    BExTrace.WriteLine("Calculated Workbook saved")
                Catch ex As Exception
                    BExTrace.WriteLine("Error occured on calculated Workbook save")
                End Try
            End If

            Try
                For Each Workbook In ExcelApp.workbooks
                    Workbook.saved = True
                    BExTrace.WriteLine("Workbook saved")
                Next

            Catch ex As Exception
                BExTrace.WriteLine("Error occured on Workbook save")
            End Try

            'close workbook
            If Not pOldWorkbook Then ExcelApp.Run(BExPrecInstConst.cNewMacroLogOff)

            ' Events stay off so closing workbooks runs no event handlers; the add-in's Auto_Close
            ' is called explicitly, and a failure there is only traced.
            ExcelApp.EnableEvents = False
            Dim laAutoClose As String
            If pOldWorkbook Then
                laAutoClose = "sapbexp.xla!Auto_Close"
            Else
                laAutoClose = "BExAnalyzer.xla!Auto_Close"
            End If
            Try
                ExcelApp.Run(laAutoClose)
                BExTrace.WriteLine("Auto_Close macro called.")
            Catch ex As Exception
                BExTrace.WriteLine("Error occured on calling Auto_Close macro.")
            End Try

            ' After Quit, every worksheet, workbook and the application reference are released so
            ' the process can exit; KillProc ends it if it still runs.
            ExcelApp.Quit()
            For Each Workbook In ExcelApp.Workbooks
                For Each Worksheet In Workbook.WorkSheets
                    ReleaseCOMObject(Worksheet)
                Next
                Workbook.Close(False)
                ReleaseCOMObject(Workbook)
            Next
            ReleaseCOMObject(ExcelApp.Workbooks)
            ReleaseCOMObject(ExcelApp)

            If Not pTimer Is Nothing Then
                pTimer.Stop()
            End If

            KillProc()
            BExTrace.WriteLine("Excel based operations finished.")
        Catch ex As Exception
            ' A failure after the timeout fired becomes a BExPrecalcTimeoutException. Any other
            ' failure is traced with the open workbooks and running processes, Excel is killed,
            ' and the original exception is returned in eException.
            If Not pTimer Is Nothing Then pTimer.Stop()
            If (pTimeoutReached) Then
                eException = New BExPrecalcTimeoutException("Timeout " & Timeout & " reached for workbook " & FileName)
                liRC = 0
            Else
                BExTrace.WriteLine(ex)
                If (Not pExcelApp Is Nothing) Then
                    'Write current workbooks to Trace
                    BExTrace.WriteLine("Current workbooks loadded:")
                    Try
                        For Each laWb In ExcelApp.workbooks
                            BExTrace.WriteLine(laWb.Path() & "\" & laWb.name)
                        Next
                    Catch exTrace As Exception
                        BExTrace.WriteLine("Failed to create workbook list.")
                    End Try
                End If

                KillProc()
                'Write current processes to Trace
                BExTrace.WriteLine("Current processes running:")
                For Each laProc In Process.GetProcesses()
                    BExTrace.WriteLine(laProc.ProcessName & " (" & laProc.Id & ") " & laProc.MainWindowTitle)
                Next
                eException = ex
            End If
        End Try

        ' lsTrace holds whatever PrepareVariables and the refresh macro collected, even when the
        ' calculation failed.
        eTrace = lsTrace

        If (liRC = 1) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' ReleaseComObject returns the remaining reference count, so looping until it reaches 0 drops
    ''' every reference this process holds; exceptions, such as for a non-COM object, are ignored.
    ''' </summary>
    Private Sub ReleaseCOMObject(ByVal iObject As Object)
        Try
            Dim i As Int32
            Do
                i = System.Runtime.InteropServices.Marshal.ReleaseComObject(iObject)
            Loop While i > 0


        Catch ex As Exception
            'Do nothing

        Finally
            iObject = Nothing

        End Try
    End Sub

    'Timeout related method - start
    Private Sub OnTimeoutReached(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        pTimeoutCounter += 1

        If Timeout <> 0 AndAlso pTimeoutCounter >= Timeout Then
            pTimeoutReached = True
            pTimer.Stop()
            BExTrace.WriteLine("Timeout " & Timeout & " reached for workbook " & FileName)
            KillProc()
            DeleteFile() ' Deletes the file that is saved in the Bex folder under Bex user profile -  this file was created for processing. The actual file is saved in the BW system for file based processing.
        Else
            BExTrace.WriteLine("Workbook " & FileName() & " " & pTimeoutCounter & " minutes in processing, timeout is " & Timeout)
        End If
    End Sub

    ''' <summary>
    ''' Counts milliseconds, 30000 per tick, against pTimeout_logon. When reached, it stops the
    ''' timer, releases one count of the named semaphore LockLogon if it exists, kills Excel and
    ''' deletes the working file.
    ''' </summary>
    Private Sub OnTimeoutReached_logon(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        pTimeoutCounter_logon += 30000 ' 30 sec

        If pTimeout_logon <> 0 AndAlso pTimeoutCounter_logon >= pTimeout_logon Then
            pTimeoutReached_logon = True
            pTimer_logon.Stop()
            BExTrace.WriteLine("Timeout " & pTimeout_logon & " reached for logon ")
            Try
                Dim laLock = Threading.Semaphore.OpenExisting("LockLogon")
                If Not laLock Is Nothing Then
                    laLock.Release()
                End If
            Catch ex As Exception
                BExTrace.WriteLine(ex)
            End Try

            KillProc()
            DeleteFile() ' Deletes the file that is saved in the Bex folder under Bex user profile -  this file was created for processing. The actual file is saved in the BW system for file based processing.
        Else
            ' Both values are in milliseconds, so dividing by 60000 logs them as minutes; for
            ' example, 90000 shows as 1.5.
            BExTrace.WriteLine("Logon " & FileName() & " " & pTimeoutCounter_logon / 60000 & " minutes in processing, timeout is " & pTimeout_logon / 60000)
        End If
    End Sub
End Class
