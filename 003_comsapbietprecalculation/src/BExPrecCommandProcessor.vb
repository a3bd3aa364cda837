Imports com.sap.bi.et.precalculation.com.sap.bi.et.common
Imports System.ServiceProcess

''' <summary>
''' Declares no members, so instances carry no state or behavior.
''' </summary>
Public Class BExPrecCommandProcessor


End Class
