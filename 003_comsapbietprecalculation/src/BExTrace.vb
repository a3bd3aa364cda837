' Writes a timestamped trace log to BExPrecalcLog.txt under BExFileUtilities.Traces through
' System.Diagnostics.Trace and a TextWriterTraceListener. Init must run before messages reach the
' file: unless the registry disables tracing, it attaches the listener and writes a banner.
' Writes, reads through TraceString and the listener swap in ClearTraceString all lock the same
' shared object, so lines from different threads do not interleave with a file reset. Each message
' line carries a per-thread name taken from a shared counter.
Imports System
Imports System.IO
Imports System.Diagnostics
Imports Microsoft.Win32

Public Class BExTrace

#Region "ClassLevelMembers"
    ''' <summary>
    ''' Listener owned by this class; ClearTraceString closes it and replaces it.
    ''' </summary>
    Private Shared psListener As TraceListener
    Private Shared psLockString As String = "LockMeTrace"
#End Region

#Region "Properties"
    Public Shared ReadOnly Property TraceFileName() As String
        Get
            TraceFileName = BExFileUtilities.Traces + "\" + "BExPrecalcLog.txt"
        End Get
    End Property
    Public Shared ReadOnly Property ThreadName() As String
        Get
            ' An unnamed thread takes the current counter value as its name, so the first unnamed
            ' thread logs as 0 and the next as 1; a thread's Name can be set only once, so it
            ' keeps that name. In VB a Nothing name compares equal to the empty string, so
            ' never-named threads match here.
            If System.Threading.Thread.CurrentThread.Name = "" Then System.Threading.Thread.CurrentThread.Name = mInstCount.ToString : mInstCount += 1
            ThreadName = System.Threading.Thread.CurrentThread.Name
        End Get
    End Property
#End Region

#Region "ClassMembers"
    Private Shared mInstCount As Integer

#End Region

#Region "Methods"
    Public Shared Sub WriteLine(ByVal iMessage As String)
        SyncLock psLockString
            ' The same stamped line also goes to the console; flushing after each message keeps
            ' the file current for TraceString.
            Trace.WriteLine(Now.ToShortDateString + " " + Now.ToLongTimeString + "." & Now.Millisecond & " (" & ThreadName & ") -> " + iMessage)
            Console.WriteLine(Now.ToShortDateString + " " + Now.ToLongTimeString + "." & Now.Millisecond & " (" & ThreadName & ") -> " + iMessage)
            System.Diagnostics.Trace.Flush()
        End SyncLock
    End Sub

    Public Shared Sub WriteLine(ByVal iException As Exception)
        SyncLock psLockString
            Trace.WriteLine(Now.ToShortDateString + " " + Now.ToLongTimeString + "." & Now.Millisecond & " -> An Exception occured in thread '" & System.Threading.Thread.CurrentThread.Name & "':")
            Dim lException As Exception = iException
            ' Walks the InnerException chain until Nothing, writing the message, full text and
            ' stack trace for each level, with a stamped header line before each inner exception.
            Do Until lException Is Nothing
                Trace.WriteLine(lException.Message)
                Trace.WriteLine(lException.ToString)
                Trace.WriteLine(lException.StackTrace)
                Trace.WriteLine("")
                lException = lException.InnerException
                If Not lException Is Nothing Then Trace.WriteLine(Now.ToShortDateString + " " + Now.ToLongTimeString + "." & Now.Millisecond & "Inner exception: " + lException.Message)
            Loop
            Trace.Flush()
        End SyncLock
    End Sub

    Public Shared Sub WriteLineSeparator()
        SyncLock psLockString
            Dim lSep As String = "* Trace Started as: " + Now.ToShortDateString + " " + Now.ToLongTimeString + "*"
            ' The star border is exactly as wide as the banner line.
            Dim lBox As String = New String("*"c, lSep.Length)
            Trace.WriteLine(lBox)
            Trace.WriteLine(lSep)
            Trace.WriteLine(lBox)
            Trace.WriteLine("")
            Trace.Flush()
        End SyncLock
    End Sub


#End Region

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property TraceString() As String
        Get
            SyncLock psLockString
                Dim lStream As FileStream = Nothing
                Dim lReader As StreamReader
                Dim lRet As String
                Try
                    ' FileShare.ReadWrite lets the read succeed while the listener still holds the
                    ' file open for writing. On failure, the exception is logged and its message
                    ' is returned in place of the log text; logging re-enters the lock, which the
                    ' same thread may do.
                    lStream = File.Open(TraceFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    lReader = New StreamReader(lStream)
                    lRet = lReader.ReadToEnd
                    lReader.Close()
                    lStream.Close()
                    Return lRet
                Catch ex As Exception
                    WriteLine(ex)
                    Return ex.Message
                Finally
                    If lStream IsNot Nothing Then lStream.Close()
                End Try
            End SyncLock
        End Get
    End Property

    Public Shared Sub Init()
        Using lKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")
            If Not lKey Is Nothing Then
                Try
                    ' PREC_TRACE defaults to True, so tracing is on when the key or value is
                    ' missing or fails conversion; only a value converting to False skips it.
                    If Not CType(lKey.GetValue("PREC_TRACE", True), Boolean) Then
                        'do not start a trace!
                        Exit Sub
                    End If
                Catch ex As Exception
                    'don't stress!
                End Try
            End If
        End Using

        SyncLock psLockString
            Try
                'clear the file to start a new trace file
                psListener = New TextWriterTraceListener(TraceFileName)
                Trace.Listeners.Add(psListener)
                WriteLineSeparator()
            Catch ex As Exception
                WriteLine(ex)
            End Try
        End SyncLock
    End Sub

    Public Shared Sub ClearTraceString()
        WriteLine("Trying to Clear the trace file")
        Try
            SyncLock psLockString
                ' The listener is closed before the delete so its file handle is released, then a
                ' fresh listener on the same path takes its place. If Init never created a
                ' listener, Close throws and the catch logs the failure, leaving no listener
                ' attached.
                psListener.Close()
                Trace.Listeners.Remove(psListener)
                File.Delete(TraceFileName)
                psListener = New TextWriterTraceListener(TraceFileName)
                Trace.Listeners.Add(psListener)
            End SyncLock
            WriteLine("TraceFileDeleted")
            WriteLineSeparator()
        Catch ex As Exception
            WriteLine("Failed to clear the tracefile:")
            WriteLine(ex)
        End Try
    End Sub
End Class
