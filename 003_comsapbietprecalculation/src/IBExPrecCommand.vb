Imports System.Data

#Region "Commands"
#Region "Command Interfaces"

''' <summary>
''' A command contract: each command receives its parameter rows, offset and BexExcelPrecDll
''' instance through Create and is executed through Run.
''' </summary>
Public Interface IBexPrecCommand

#Region "Enums"
    ''' <summary>
    ''' Separates commands meant for before byte collection from those meant for after it.
    ''' </summary>
    Enum RunMode
        BeforeByteCollection
        AfterByteCollection
    End Enum
#End Region

#Region "Methods"
    ''' <summary>
    ''' When iRunMode is omitted, it defaults to BeforeByteCollection.
    ''' </summary>
    Sub Create(ByVal iParams As DataRow(), ByVal iOffset As Integer, ByVal iInstance As BexExcelPrecDll, Optional ByVal iRunMode As RunMode = RunMode.BeforeByteCollection)
    Sub Run()
#End Region

#Region "Properties"
    ''' <summary>
    ''' Exposes the command's RunMode, which is one of the two byte-collection phases.
    ''' </summary>
    ReadOnly Property GetRunMode() As RunMode
#End Region
End Interface

#End Region
#End Region
