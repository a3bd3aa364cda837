' Supplies the SAP .NET Connector with what an RFC server for workbook precalculation needs:
' registration parameters, typed rows for the returned message table, a remotable trace sink and a
' hand-built repository of function signatures. RfcServerConfiguration receives its four settings
' once at construction and hands them back on every GetParameters call, switching connector
' tracing on when the trace evaluation yields a nonzero level. PrepareRfcFunctionMetaData scans
' BExPreCalcRFCServerImpl for methods carrying RfcServerFunctionAttribute and gives each one
' parameter metadata chosen by its function name, so a new handler needs both the attribute and a
' matching Case. BICS_PROV_MESSAGE mirrors, field for field, the structure declared for
' E_T_MESSAGE.
Imports SAP.Middleware.Connector

''' <summary>
''' Server configuration that the connector queries for registration settings; it holds only values
''' fixed at construction plus the last evaluated trace level.
''' </summary>
Public Class RfcServerConfiguration
   Implements IServerConfiguration



   ''' <summary>
   ''' Set once by the constructor and never changed afterwards, so every GetParameters call reports
   ''' the same registration target.
   ''' </summary>
   Private lProgId, lGatewayHost, lGatewayService, lName As String

   ''' <summary>
   ''' Reads args by position: 0 program ID, 1 gateway host, 2 gateway service, 3 server name. An
   ''' array with fewer than four entries throws IndexOutOfRangeException, and entries beyond the
   ''' fourth are ignored.
   ''' </summary>
   Public Sub New(args() As String)
      lProgId = args(0)
      lGatewayHost = args(1)
      lGatewayService = args(2)
      lName = args(3)
   End Sub

   ''' <summary>
   ''' The empty body returns the Boolean default False, reporting that this configuration raises no
   ''' change events.
   ''' </summary>
   Public Function ChangeEventsSupported() As Boolean Implements IServerConfiguration.ChangeEventsSupported

   End Function

   ''' <summary>
   ''' Declared because IServerConfiguration requires it; nothing in this class raises it.
   ''' </summary>
   Public Event ConfigurationChanged As RfcServerManager.ConfigurationChangeHandler Implements IServerConfiguration.ConfigurationChanged

   ''' <summary>
   ''' Holds the level from the most recent GetParameters call and is overwritten on every call.
   ''' </summary>
   Dim lNCo3TraceLevel As Integer


   ''' <summary>
   ''' destinationName is not consulted, so every server name gets the same parameter set, built as
   ''' a new object on each call.
   ''' </summary>
   Public Function GetParameters(destinationName As String) As RfcConfigParameters Implements IServerConfiguration.GetParameters
      ' Assigning to the function name sets the return value that the following Add calls fill in.
      GetParameters = New RfcConfigParameters

      GetParameters.Add(RfcConfigParameters.Name, lName)
      GetParameters.Add(RfcConfigParameters.GatewayHost, lGatewayHost)
      GetParameters.Add(RfcConfigParameters.GatewayService, lGatewayService)
      GetParameters.Add(RfcConfigParameters.ProgramID, lProgId)

      ' Registration counts are passed as strings: the server starts with 2 gateway registrations
      ' and may grow to at most 100.
      GetParameters.Add("MAX_REG_COUNT", "100")
      GetParameters.Add("REG_COUNT", "2")
      ' The trace level is re-evaluated on every call rather than cached from construction.
      lNCo3TraceLevel = BExPrecNCo3Trace.NCo3TraceEvaluation()
      ' A level of 0 leaves tracing off: no Trace parameter is added and the trace directory is
      ' left unchanged.
      If lNCo3TraceLevel <> 0 Then
         GetParameters.Add(RfcConfigParameters.Trace, lNCo3TraceLevel.ToString())
         ' TraceDirectory is a shared setting of the connector, so it applies to all connector
         ' tracing in the process, not just this server.
         RfcTrace.TraceDirectory = BExPrecNCo3Trace.BExTempPath
      End If

   End Function

End Class


''' <summary>
''' One message row; each property name and its XmlElement name equal a field name of the
''' BICS_PROV_MESSAGE RFC structure, so rows line up with that table by name.
''' </summary>
<Serializable()> Public Class BICS_PROV_MESSAGE
   Private _CONTEXT_ID As Int32
   Private _MSGTY As String
   Private _MSGID As String
   Private _MSGNO As String
   Private _MSGV1 As String
   Private _MSGV2 As String
   Private _MSGV3 As String
   Private _MSGV4 As String
   Private _TEXT As String

   ''' <summary>
   ''' Unqualified form writes the element without a namespace prefix, keeping the XML name
   ''' identical to the RFC field name.
   ''' </summary>
   <Xml.Serialization.XmlElement("CONTEXT_ID", Form:=Xml.Schema.XmlSchemaForm.Unqualified)> Property CONTEXT_ID As Int32
      Get
         Return _CONTEXT_ID
      End Get
      Set(ByVal Value As Int32)
         _CONTEXT_ID = Value
      End Set
   End Property
   <Xml.Serialization.XmlElement("MSGTY", Form:=Xml.Schema.XmlSchemaForm.Unqualified)> Property MSGTY As String
      Get
         Return _MSGTY
      End Get
      Set(ByVal Value As String)
         _MSGTY = Value
      End Set
   End Property
   <Xml.Serialization.XmlElement("MSGID", Form:=Xml.Schema.XmlSchemaForm.Unqualified)> Property MSGID As String
      Get
         Return _MSGID
      End Get
      Set(ByVal Value As String)
         _MSGID = Value
      End Set
   End Property
   <Xml.Serialization.XmlElement("MSGNO", Form:=Xml.Schema.XmlSchemaForm.Unqualified)> Property MSGNO As String
      Get
         Return _MSGNO
      End Get
      Set(ByVal Value As String)
         _MSGNO = Value
      End Set
   End Property
   <Xml.Serialization.XmlElement("MSGV1", Form:=Xml.Schema.XmlSchemaForm.Unqualified)> Property MSGV1 As String
      Get
         Return _MSGV1
      End Get
      Set(ByVal Value As String)
         _MSGV1 = Value
      End Set
   End Property
   <Xml.Serialization.XmlElement("MSGV2", Form:=Xml.Schema.XmlSchemaForm.Unqualified)> Property MSGV2 As String
      Get
         Return _MSGV2
      End Get
      Set(ByVal Value As String)
         _MSGV2 = Value
      End Set
   End Property
   <Xml.Serialization.XmlElement("MSGV3", Form:=Xml.Schema.XmlSchemaForm.Unqualified)> Property MSGV3 As String
      Get
         Return _MSGV3
      End Get
      Set(ByVal Value As String)
         _MSGV3 = Value
      End Set
   End Property
   <Xml.Serialization.XmlElement("MSGV4", Form:=Xml.Schema.XmlSchemaForm.Unqualified)> Property MSGV4 As String
      Get
         Return _MSGV4
      End Get
      Set(ByVal Value As String)
         _MSGV4 = Value
      End Set
   End Property
   <Xml.Serialization.XmlElement("TEXT", Form:=Xml.Schema.XmlSchemaForm.Unqualified)> Property TEXT As String
      Get
         Return _TEXT
      End Get
      Set(ByVal Value As String)
         _TEXT = Value
      End Set
   End Property
End Class

''' <summary>
''' Typed table of message rows that stores them in the List inherited from BExTable and wraps its
''' Object-based members with BICS_PROV_MESSAGE signatures.
''' </summary>
<Serializable()> Public Class BICS_PROV_T_MESSAGE
   Inherits BExTable
   ''' <summary>
   ''' GetElementType and CreateNewRow give callers the row type and a fresh empty row without
   ''' naming BICS_PROV_MESSAGE themselves.
   ''' </summary>
   Public Function GetElementType() As Type
      Return GetType(BICS_PROV_MESSAGE)
   End Function
   Public Function CreateNewRow() As Object
      Return New BICS_PROV_MESSAGE
   End Function
   ''' <summary>
   ''' Default lets callers write table(i); the getter converts the stored Object to
   ''' BICS_PROV_MESSAGE on return.
   ''' </summary>
   Default Public Overloads Property Item(ByVal Index As Integer) As BICS_PROV_MESSAGE
      Get
         Return List(Index)
      End Get
      Set(ByVal Value As BICS_PROV_MESSAGE)
         List(Index) = Value
      End Set
   End Property
   ''' <summary>
   ''' Returns the position at which the new row was stored.
   ''' </summary>
   Public Overloads Function Add(ByVal Value As BICS_PROV_MESSAGE) As Integer
      Return List.Add(Value)
   End Function
   Public Overloads Sub Insert(ByVal Index As Integer, ByVal Value As BICS_PROV_MESSAGE)
      List.Insert(Index, Value)
   End Sub
   Public Overloads Function IndexOf(ByVal Value As BICS_PROV_MESSAGE) As Integer
      Return List.IndexOf(Value)
   End Function
   Public Overloads Function Contains(ByVal Value As BICS_PROV_MESSAGE) As Boolean
      Return List.Contains(Value)
   End Function
   Public Overloads Sub Remove(ByVal Value As BICS_PROV_MESSAGE)
      List.Remove(Value)
   End Sub
   ''' <summary>
   ''' Copies all rows into the destination array starting at position Index of that array.
   ''' </summary>
   Public Overloads Sub CopyTo(ByVal [Array]() As BICS_PROV_MESSAGE, ByVal Index As Integer)
      List.CopyTo([Array], Index)
   End Sub
End Class


''' <summary>
''' Deriving from MarshalByRefObject means a caller in another application domain holds a proxy, and
''' both methods run in the domain that created the instance.
''' </summary>
Public Class RemoteTraceIPC
   Inherits MarshalByRefObject

   ''' <summary>
   ''' Sends the same text to the Trace listeners and to the console, so it appears even when no
   ''' listener is configured.
   ''' </summary>
   Public Sub addTrace(ByVal iMessage As String)
      Trace.WriteLine(iMessage)
      Console.WriteLine(iMessage)
   End Sub

   ''' <summary>
   ''' Delegates to BExTrace.ClearTraceString in the domain that owns this object.
   ''' </summary>
   Public Sub clearTrace()
      BExTrace.ClearTraceString()
   End Sub
End Class


Public Class RfcFunctionMetaDataLookUp
   ''' <summary>
   ''' Builds a new repository on every call; nothing is cached between calls.
   ''' </summary>
   Public Shared Function PrepareRfcFunctionMetaData() As RfcCustomRepository
      Dim LocalRepository As New RfcCustomRepository
      Dim datatable As RfcTableMetadata
      Dim [structure] As RfcStructureMetadata
      Dim parameter As RfcParameterMetadata
      ' Holds table parameters shared by several functions, keyed by a lookup name that is not
      ' always the parameter name (BICS_PROV_MESSAGE maps to E_T_MESSAGE).
      Dim paramList As Hashtable = New Hashtable

      '****************   structure - BICS_PROV_MESSAGE start  ****************
      [structure] = New RfcStructureMetadata("BICS_PROV_MESSAGE")
      ' Arguments after the type are non-Unicode length, non-Unicode offset, Unicode length,
      ' Unicode offset; CHAR fields take two bytes per character in the Unicode layout.
      [structure].AddField(New RfcFieldMetadata("CONTEXT_ID", RfcDataType.INT4, 4, 0, 4, 0))
      [structure].AddField(New RfcFieldMetadata("MSGTY", RfcDataType.CHAR, 1, 4, 2, 4))
      ' Worked offsets: CONTEXT_ID 4 bytes plus MSGTY 1 puts MSGID at 5, while in Unicode 4 plus 2
      ' puts it at 6 with length 20 times 2 = 40.
      [structure].AddField(New RfcFieldMetadata("MSGID", RfcDataType.CHAR, 20, 5, 40, 6))
      [structure].AddField(New RfcFieldMetadata("MSGNO", RfcDataType.CHAR, 3, 25, 6, 46))
      [structure].AddField(New RfcFieldMetadata("MSGV1", RfcDataType.CHAR, 50, 28, 100, 52))
      [structure].AddField(New RfcFieldMetadata("MSGV2", RfcDataType.CHAR, 50, 78, 100, 152))
      [structure].AddField(New RfcFieldMetadata("MSGV3", RfcDataType.CHAR, 50, 128, 100, 252))
      [structure].AddField(New RfcFieldMetadata("MSGV4", RfcDataType.CHAR, 50, 178, 100, 352))
      [structure].AddField(New RfcFieldMetadata("TEXT", RfcDataType.CHAR, 220, 228, 440, 452))
      ' The table and its TABLES parameter share the name E_T_MESSAGE, which is what the calling
      ' system sees.
      datatable = New RfcTableMetadata("E_T_MESSAGE", [structure])
      parameter = New RfcParameterMetadata("E_T_MESSAGE", datatable, RfcDirection.TABLES, False)
      ' Stored under a key other than the parameter name; the Cases below must look it up as
      ' BICS_PROV_MESSAGE.
      paramList.Add("BICS_PROV_MESSAGE", parameter)
      '****************   structure - BICS_PROV_MESSAGE end    ****************

      '****************   structure - RSRWBSTORE start    ****************
      [structure] = New RfcStructureMetadata("RSRWBSTORE")
      [structure].AddField(New RfcFieldMetadata("WORKBOOKID", RfcDataType.CHAR, 25, 0, 50, 0))
      [structure].AddField(New RfcFieldMetadata("OBJVERS", RfcDataType.CHAR, 1, 25, 2, 50))
      ' WORKBOOKID 25 plus OBJVERS 1 ends at 26, so the INT4 is padded to 28; in Unicode 50 plus 2
      ' is already 52.
      [structure].AddField(New RfcFieldMetadata("LINENUMBER", RfcDataType.INT4, 4, 28, 4, 52))
      [structure].AddField(New RfcFieldMetadata("CLUSTR", RfcDataType.INT2, 2, 32, 2, 56))
      ' BYTE data has the same length, 2886, in both layouts, so only its offset differs.
      [structure].AddField(New RfcFieldMetadata("CLUSTD", RfcDataType.BYTE, 2886, 34, 2886, 58))
      datatable = New RfcTableMetadata("C_T_BIN_FILE", [structure])
      parameter = New RfcParameterMetadata("C_T_BIN_FILE", datatable, RfcDirection.TABLES, False)
      paramList.Add("C_T_BIN_FILE", parameter)
      '****************   structure - RSRWBSTORE end    ****************

      '****************   structure - RRX_S_W3QUERY start    ****************
      [structure] = New RfcStructureMetadata("RRX_S_W3QUERY")
      ' One structure serves two tables, server properties and workbook properties, each with its
      ' own TABLES parameter.
      [structure].AddField(New RfcFieldMetadata("NAME", RfcDataType.CHAR, 30, 0, 60, 0))
      [structure].AddField(New RfcFieldMetadata("VALUE", RfcDataType.CHAR, 250, 30, 500, 60))
      '1st table
      datatable = New RfcTableMetadata("I_T_SERVERPROPERTIES", [structure])
      parameter = New RfcParameterMetadata("I_T_SERVERPROPERTIES", datatable, RfcDirection.TABLES, False)
      paramList.Add("I_T_SERVERPROPERTIES", parameter)
      '2nd table
      datatable = New RfcTableMetadata("I_T_WORKBOOKPROPERTIES", [structure])
      parameter = New RfcParameterMetadata("I_T_WORKBOOKPROPERTIES", datatable, RfcDirection.TABLES, False)
      paramList.Add("I_T_WORKBOOKPROPERTIES", parameter)
      '****************   structure - RRX_S_W3QUERY end    ****************

      For Each method In GetType(BExPreCalcRFCServerImpl).GetMethods()
         ' Searches inherited attributes too; methods without the attribute yield Nothing and are
         ' skipped.
         Dim functionAttribute = DirectCast(Attribute.GetCustomAttribute(method, GetType(RfcServerFunctionAttribute), True), RfcServerFunctionAttribute)

         If Not functionAttribute Is Nothing Then
            'define function  
            Dim Metadata = New RfcFunctionMetadata(functionAttribute.Name)
            ' A function name with no matching Case is still registered further down, but with no
            ' parameters.
            Select Case Metadata.Name
               Case "RS_PREC_GET_SERVER_STATUS"
                  '1. parameter E_S_STATE
                  Dim structure1 = New RfcStructureMetadata("RSR_S_PREC_STATE")
                  ' The four-argument form gives only the two lengths for these STRING and INT4
                  ' fields, with no offsets.
                  structure1.AddField(New RfcFieldMetadata("CURRENT_ACTIVITY", RfcDataType.STRING, 100, 100))
                  structure1.AddField(New RfcFieldMetadata("CURRENT_INSTANCES", RfcDataType.INT4, 10, 10))
                  ' The state structure is returned to the caller as an EXPORT parameter.
                  Metadata.AddParameter(New RfcParameterMetadata("E_S_STATE", structure1, RfcDirection.EXPORT, False))
               Case "RS_PREC_LAUNCH_EXCEL"
                  'general paramaters
                  Metadata.AddParameter(New RfcParameterMetadata("GWHOST", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("GWSERVICE", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("JOBNAME", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("NEWVERSION", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("SESSIONID", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("SYSNO", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("USER", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  'BICS_PROV_MESSAGE - defined above
                  Metadata.AddParameter(paramList.Item("BICS_PROV_MESSAGE"))
               Case "RS_PREC_PRECALCULATE"
                  'general parameters start
                  Metadata.AddParameter(New RfcParameterMetadata("I_JOBNAME", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("I_REQUESTEDTYPE", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("I_SESSIONID", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("I_TRANSPRINTER", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("I_VARIANT", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  'general parameters end

                  'C_T_BIN_FILE
                  Metadata.AddParameter(paramList.Item("C_T_BIN_FILE"))

                  'E_T_MESSAGE
                  Metadata.AddParameter(paramList.Item("BICS_PROV_MESSAGE"))

                  '1. parameter I_T_SERVERPROPERTIES                    
                  Metadata.AddParameter(paramList.Item("I_T_SERVERPROPERTIES"))

                  '2. parameter  I_T_VAR
                  Dim structure1 = New RfcStructureMetadata("RRX_VAR")
                  ' Variable rows for the older interface; LOW and HIGH hold 60 characters here
                  ' against 250 in the 740 layout.
                  structure1.AddField(New RfcFieldMetadata("VNAM", RfcDataType.CHAR, 30, 0, 60, 0))
                  structure1.AddField(New RfcFieldMetadata("VARTYP", RfcDataType.CHAR, 1, 30, 2, 60))
                  structure1.AddField(New RfcFieldMetadata("VPARSEL", RfcDataType.CHAR, 1, 31, 2, 62))
                  structure1.AddField(New RfcFieldMetadata("SIGN", RfcDataType.CHAR, 1, 32, 2, 64))
                  structure1.AddField(New RfcFieldMetadata("OPT", RfcDataType.CHAR, 2, 33, 4, 66))
                  structure1.AddField(New RfcFieldMetadata("LOW", RfcDataType.CHAR, 60, 35, 120, 70))
                  structure1.AddField(New RfcFieldMetadata("LOW_EXT", RfcDataType.CHAR, 70, 95, 140, 190))
                  structure1.AddField(New RfcFieldMetadata("HIGH", RfcDataType.CHAR, 60, 165, 120, 330))
                  structure1.AddField(New RfcFieldMetadata("HIGH_EXT", RfcDataType.CHAR, 70, 225, 140, 450))
                  structure1.AddField(New RfcFieldMetadata("LOWTXT", RfcDataType.CHAR, 60, 295, 120, 590))
                  ' LOWTXT at 295 with length 60 ends at 355, so the INT4 is padded to 356; in
                  ' Unicode 590 plus 120 gives 710, padded to 712.
                  structure1.AddField(New RfcFieldMetadata("LOWTXT_LEN", RfcDataType.INT4, 4, 356, 4, 712))
                  structure1.AddField(New RfcFieldMetadata("HIGHTXT", RfcDataType.CHAR, 60, 360, 120, 716))
                  structure1.AddField(New RfcFieldMetadata("HIGHTXT_LEN", RfcDataType.INT4, 4, 420, 4, 836))
                  structure1.AddField(New RfcFieldMetadata("HRYTXT", RfcDataType.CHAR, 60, 424, 120, 840))
                  structure1.AddField(New RfcFieldMetadata("HRYTXT_LEN", RfcDataType.INT4, 4, 484, 4, 960))
                  structure1.AddField(New RfcFieldMetadata("VTXT", RfcDataType.CHAR, 60, 488, 120, 964))
                  structure1.AddField(New RfcFieldMetadata("VTXT_LEN", RfcDataType.INT4, 4, 548, 4, 1084))
                  structure1.AddField(New RfcFieldMetadata("HELP_AVAIL", RfcDataType.CHAR, 1, 552, 2, 1088))
                  structure1.AddField(New RfcFieldMetadata("MSG_NR", RfcDataType.CHAR, 3, 553, 6, 1090))
                  structure1.AddField(New RfcFieldMetadata("IOBJNM", RfcDataType.CHAR, 30, 556, 60, 1096))
                  structure1.AddField(New RfcFieldMetadata("LOW_CMP", RfcDataType.CHAR, 60, 586, 120, 1156))
                  datatable = New RfcTableMetadata("I_T_VAR", structure1)
                  ' Declared TABLES, so the table is passed in both directions like the other
                  ' table parameters.
                  Metadata.AddParameter(New RfcParameterMetadata("I_T_VAR", datatable, RfcDirection.TABLES, False))

                  '27-08-2014 parameter C_VARIANT is not implemented
                  'Parameter ignored
                  '3. parameter I_T_WORKBOOKPROPERTIES
                  Metadata.AddParameter(paramList.Item("I_T_WORKBOOKPROPERTIES"))
               ' Same parameters as RS_PREC_PRECALCULATE except that the variable table uses the
               ' wider RRX_X_VAR layout.
               Case "RS_PREC_PRECALCULATE_740"
                  Metadata.AddParameter(New RfcParameterMetadata("I_JOBNAME", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("I_REQUESTEDTYPE", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("I_SESSIONID", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("I_TRANSPRINTER", RfcDataType.STRING, RfcDirection.IMPORT, False))
                  Metadata.AddParameter(New RfcParameterMetadata("I_VARIANT", RfcDataType.STRING, RfcDirection.IMPORT, False))

                  'general parameters end
                  'C_T_BIN_FILE
                  Metadata.AddParameter(paramList.Item("C_T_BIN_FILE"))
                  'E_T_MESSAGE
                  Metadata.AddParameter(paramList.Item("BICS_PROV_MESSAGE"))
                  '1. parameter I_T_SERVERPROPERTIES                       
                  Metadata.AddParameter(paramList.Item("I_T_SERVERPROPERTIES"))

                  'start of VAR_740
                  '2. parameter  I_T_VAR_740
                  Dim structure1 = New RfcStructureMetadata("RRX_X_VAR")
                  structure1.AddField(New RfcFieldMetadata("VNAM", RfcDataType.CHAR, 30, 0, 60, 0))
                  structure1.AddField(New RfcFieldMetadata("VARTYP", RfcDataType.CHAR, 1, 30, 2, 60))
                  structure1.AddField(New RfcFieldMetadata("VPARSEL", RfcDataType.CHAR, 1, 31, 2, 62))
                  structure1.AddField(New RfcFieldMetadata("SIGN", RfcDataType.CHAR, 1, 32, 2, 64))
                  structure1.AddField(New RfcFieldMetadata("OPT", RfcDataType.CHAR, 2, 33, 4, 66))
                  structure1.AddField(New RfcFieldMetadata("LOW", RfcDataType.CHAR, 250, 35, 500, 70))
                  structure1.AddField(New RfcFieldMetadata("LOW_EXT", RfcDataType.CHAR, 250, 285, 500, 570))
                  structure1.AddField(New RfcFieldMetadata("HIGH", RfcDataType.CHAR, 250, 535, 500, 1070))
                  structure1.AddField(New RfcFieldMetadata("HIGH_EXT", RfcDataType.CHAR, 250, 785, 500, 1570))
                  ' The text fields widen to 1333 characters, 2666 bytes in Unicode, which shifts
                  ' every later offset.
                  structure1.AddField(New RfcFieldMetadata("LOWTXT", RfcDataType.CHAR, 1333, 1035, 2666, 2070))
                  ' LOWTXT at 1035 plus 1333 ends at 2368, already a multiple of 4, so no padding;
                  ' Unicode 2070 plus 2666 gives 4736.
                  structure1.AddField(New RfcFieldMetadata("LOWTXT_LEN", RfcDataType.INT4, 4, 2368, 4, 4736))
                  structure1.AddField(New RfcFieldMetadata("HIGHTXT", RfcDataType.CHAR, 1333, 2372, 2666, 4740))
                  structure1.AddField(New RfcFieldMetadata("HIGHTXT_LEN", RfcDataType.INT4, 4, 3708, 4, 7408))
                  structure1.AddField(New RfcFieldMetadata("HRYTXT", RfcDataType.CHAR, 60, 3712, 120, 7412))
                  structure1.AddField(New RfcFieldMetadata("HRYTXT_LEN", RfcDataType.INT4, 4, 3772, 4, 7532))
                  structure1.AddField(New RfcFieldMetadata("VTXT", RfcDataType.CHAR, 60, 3776, 120, 7536))
                  structure1.AddField(New RfcFieldMetadata("VTXT_LEN", RfcDataType.INT4, 4, 3836, 4, 7656))
                  structure1.AddField(New RfcFieldMetadata("HELP_AVAIL", RfcDataType.CHAR, 1, 3840, 2, 7660))
                  structure1.AddField(New RfcFieldMetadata("MSG_NR", RfcDataType.CHAR, 3, 3841, 6, 7662))
                  structure1.AddField(New RfcFieldMetadata("IOBJNM", RfcDataType.CHAR, 30, 3844, 60, 7668))
                  structure1.AddField(New RfcFieldMetadata("LOW_CMP", RfcDataType.CHAR, 250, 3874, 500, 7728))
                  datatable = New RfcTableMetadata("I_T_VAR_740", structure1)
                  ' The table metadata is named I_T_VAR_740, but the parameter keeps the name
                  ' I_T_VAR, so callers pass the variable table under one name in both functions.
                  Metadata.AddParameter(New RfcParameterMetadata("I_T_VAR", datatable, RfcDirection.TABLES, False))
                  'end of VAR_740

                  '27-08-2014 parameter C_VARIANT is not implemented
                  'Parameter ignored
                  '3. parameter I_T_WORKBOOKPROPERTIES
                  Metadata.AddParameter(paramList.Item("I_T_WORKBOOKPROPERTIES"))
               ' The only parameter is the E_SUBRC return code, exported as CHAR so the caller can
               ' see whether initialization succeeded.
               Case "RS_PREC_INITIALIZE_LOG"
                  'Parameter E_SUBRC
                  ' - needed to check if initialization was successful
                  Metadata.AddParameter(New RfcParameterMetadata("E_SUBRC", RfcDataType.CHAR, RfcDirection.EXPORT, False))
               Case "RS_PREC_STOP_RFC_SERVER"
                  ' Takes a single IMPORT string, IDUMMY; nothing else is declared for stopping
                  ' the server.
                  Metadata.AddParameter(New RfcParameterMetadata("IDUMMY", RfcDataType.STRING, RfcDirection.IMPORT, False))
               Case "RS_PREC_GET_CURRENT_LOG"
                  ' E_LOG is CHANGING, so the log string is passed in and comes back after the
                  ' call.
                  Metadata.AddParameter(New RfcParameterMetadata("E_LOG", RfcDataType.STRING, RfcDirection.CHANGING, False))
            End Select
            ' Runs for every attributed method, whether or not a Case above added parameters.
            LocalRepository.AddFunctionMetadata(Metadata)
         End If
      Next method

      ' Holds one function entry per attributed public method of BExPreCalcRFCServerImpl.
      Return LocalRepository
   End Function
End Class
