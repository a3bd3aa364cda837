' Builds the folder paths for trace, image and workbook files under a BW root, and keeps a shared
' list of files to delete at shutdown. The root depends on psWorkbooktrusted, which
' WorkbookTrusted sets from the registry. Each path property recomputes from that flag on every
' read, so after the flag changes, EnsureFolderStructure must run again before the folders exist.
' The shared constructor does both steps on first use of the class. Dispose removes files
' registered through AddFile unless the registry asks to keep them.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System
Imports System.IO
Imports Microsoft.Win32

#Region "BEx File Utilities"

Public Class BExFileUtilities

#Region "InstanceMemberVars"
    ''' <summary>
    ''' Names registered by AddFile; Delete and Dispose remove entries, matched by exact,
    ''' case-sensitive string equality.
    ''' </summary>
    Private Shared psFileList As Collections.IList = New ArrayList
    Private Shared psWorkbooktrusted As Boolean
#End Region

#Region "Constants"
    Private Const cFolderBW As String = "BW"
    Private Const cFolderAnalyzer As String = "Analyzer"
    Private Const cFolderTraces As String = "Traces"
    Private Const cFolderImages As String = "Images"
    Private Const cFolderWorkbooks As String = "Workbooks"
#End Region

#Region "Properties"
    Public Shared ReadOnly Property Analyzer() As String
        Get
            'get path to analyzer storage root
            Analyzer = BW & "\" & cFolderAnalyzer
        End Get
    End Property

    ''' <summary>
    ''' When trusted, the root is the folder BW under the path in the environment variable BW;
    ''' otherwise it is under the TEMP variable, so trace files go to TEMP\BW\Analyzer\Traces.
    ''' </summary>
    Public Shared ReadOnly Property BW() As String
        Get
            'Set based on trusted location
            If psWorkbooktrusted Then
                'Trusted location
                BW = Environ(cFolderBW) + "\" + cFolderBW
            Else
                BW = Environ(BExPrecInstConst.cTempPathVariable) + "\" + cFolderBW
            End If
        End Get
    End Property

    Public Shared ReadOnly Property Traces() As String
        Get
            Traces = Analyzer & "\" & cFolderTraces
        End Get
    End Property

    Public Shared ReadOnly Property Images() As String
        Get
            Images = Analyzer & "\" & cFolderImages
        End Get
    End Property

    Public Shared ReadOnly Property Workbooks() As String
        Get
            Workbooks = Analyzer & "\" & cFolderWorkbooks
        End Get
    End Property
#End Region

    Public Shared Sub AddFile(ByVal iFileName As String)
        psFileList.Add(iFileName)
    End Sub

    ''' <summary>
    ''' WorkbookTrusted runs before EnsureFolderStructure, so the folders are created under the
    ''' root that the later paths use.
    ''' </summary>
    Shared Sub New()
        WorkbookTrusted()
        EnsureFolderStructure()
    End Sub

    Public Shared Sub EnsureFolderStructure()
        If Not System.IO.Directory.Exists(BW) Then System.IO.Directory.CreateDirectory(BW)
        If Not System.IO.Directory.Exists(Analyzer) Then System.IO.Directory.CreateDirectory(Analyzer)
        If Not System.IO.Directory.Exists(Traces) Then System.IO.Directory.CreateDirectory(Traces)
        If Not System.IO.Directory.Exists(Images) Then System.IO.Directory.CreateDirectory(Images)
        If Not System.IO.Directory.Exists(Workbooks) Then System.IO.Directory.CreateDirectory(Workbooks)
    End Sub

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any failure is swallowed, and the list entry is removed only after the delete, so a file
    ''' that could not be deleted stays listed for a later attempt.
    ''' </summary>
    Friend Shared Sub Delete(ByVal iFileName As String)
        Try
            System.IO.File.Delete(iFileName)
            If psFileList.Contains(iFileName) Then psFileList.Remove(iFileName)
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub Dispose()
        Using lKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")
            If Not lKey Is Nothing Then
                Try
                    ' Only a value that converts to True skips cleanup; a missing key or value, or
                    ' one that fails conversion, falls through to deleting.
                    If CType(lKey.GetValue("KEEP_FILES", False), Boolean) Then
                        'keep files!
                        Exit Sub
                    End If
                Catch ex As Exception
                    'don't stress!
                End Try
            End If
        End Using
        Dim lArrList As ArrayList
        SyncLock psFileList
            'copy files
            lArrList = New ArrayList
            For Each lFile As String In psFileList
                lArrList.Add(lFile)
            Next

            For Each lFile As String In lArrList
                Delete(lFile)
            Next
        End SyncLock
    End Sub

    Public Shared Sub WorkbookTrusted() ' get the value from the registry, must be set by BW extractor
        Try
            ' A missing key makes OpenSubKey return Nothing, and the resulting exception is
            ' caught, so trust defaults to False; only the exact string X turns it on.
            psWorkbooktrusted = Registry.ClassesRoot.OpenSubKey(BExPrecInstConst.cSapBExXLAName + "\ANA_TRUST_XL2010").GetValue("TRUST").Equals("X")
        Catch ex As Exception
            psWorkbooktrusted = False
        End Try
    End Sub

End Class

#End Region
