''' <summary>
''' Shared constants for the precalculation code: macro names qualified as addin!macro, in a set for
''' older BW releases and a cNew set for BW7 or higher; the registry key name that
''' BExFileUtilities.WorkbookTrusted reads; the environment variable name that BExFileUtilities.BW
''' uses for the untrusted root; a prefix for generated file names; and the single-letter codes in
''' RequestedType for the kind of precalculation asked for.
''' </summary>
Public Class BExPrecInstConst

    ' constant when called by older BW releases
    Public Const cSapBExXLAName As String = "SAP.BusinessExplorer.Analyzer"
    Public Const cMacroConnection As String = "sapbexp.xla!SAPBEX0serverLaunch"
    Public Const cMacroRefresh As String = "sapbexp.xla!SAPBEXrefresh"
    Public Const cMacroCreateHeader As String = "sapbexp.xla!CreateHeader"
    Public Const cMacroCreateFooter As String = "sapbexp.xla!CreateFooter"
    Public Const cMacroPerformOlapCMD As String = "sapbexp.xla!PerformOlapCommand"
    Public Const cMacroGetPid As String = "sapbexp.xla!GetPid"
    Public Const cMacroConnected As String = "sapbexp.xla!SAPBEXConnected"

    ' constants when called by BW7 or higher
    Public Const cNewSapBExXLAName As String = "SAP.BusinessExplorer.Analyzer"
    Public Const cNewMacroConnection As String = "BExAnalyzer.xla!SAPBEX0serverLaunch"
    Public Const cNewMacroGetMessage As String = "BExAnalyzer.xla!GetMessage"
    Public Const cNewMacroRefresh As String = "BExAnalyzer.xla!MenuRefreshPrecalc"
    Public Const cNewMacroCreateHeader As String = "BExAnalyzer.xla!CreateHeader"
    Public Const cNewMacroCreateFooter As String = "BExAnalyzer.xla!CreateFooter"
    Public Const cNewMacroPerformOlapCMD As String = "BExAnalyzer.xla!PerformOlapCommand"
    Public Const cNewMacroGetPid As String = "BExAnalyzer.xla!GetPid"
    Public Const cNewMacroConnected As String = "BExAnalyzer.xla!isConnected"
    Public Const cNewMacroLogOff As String = "BExAnalyzer.xla!LogOff"

    'key value to create filenames
    Public Const cFileNamePrefix As String = "SAPBEXPREC"
    Public Const cTempPathVariable As String = "TEMP"

    'Requested Type of Precalculationn
    Public Class RequestedType
        Public Const cExcel As String = "E"
        Public Const cAbort As String = "X"
    End Class

End Class
