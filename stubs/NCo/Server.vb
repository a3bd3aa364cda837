' Stand-in for the connector library's server side (namespace SAP.Middleware.Connector), and for
' the gateway: the server listens over HTTP on the gateway host, at the port of the gateway service
' ("sapgwNN" is 33NN), for calls POSTed to /<program ID>/<function name> as XML, runs the handler
' whose RfcServerFunction name fits and answers the export, changing and table values as XML.
Imports System.Reflection
Imports System.Threading

Namespace SAP.Middleware.Connector

   Public Class RfcConfigParameters
      Inherits Dictionary(Of String, String)

      Public Const Name As String = "NAME"
      Public Const GatewayHost As String = "GWHOST"
      Public Const GatewayService As String = "GWSERV"
      Public Const ProgramID As String = "PROGRAM_ID"
      Public Const Trace As String = "TRACE"
   End Class

   Public Interface IServerConfiguration
      Function ChangeEventsSupported() As Boolean
      Event ConfigurationChanged As RfcServerManager.ConfigurationChangeHandler
      Function GetParameters(serverName As String) As RfcConfigParameters
   End Interface

   Public Class RfcTrace
      ''' <summary>Where a server with a trace level above 0 writes its call trace.</summary>
      Public Shared Property TraceDirectory As String = "."
   End Class

   <AttributeUsage(AttributeTargets.Method)>
   Public Class RfcServerFunctionAttribute
      Inherits Attribute

      Public Property Name As String
   End Class

   ''' <summary>Handed to each handler with the function of the call.</summary>
   Public Class RfcServerContext
   End Class

   Public Class RfcServerManager
      Public Delegate Sub ConfigurationChangeHandler(serverName As String, changedParameters As RfcConfigParameters)

      Private Shared configuration As IServerConfiguration

      Public Shared Sub RegisterServerConfiguration(config As IServerConfiguration)
         configuration = config
      End Sub

      ''' <summary>A server with the registered configuration's parameters for this name.</summary>
      Public Shared Function GetServer(serverName As String, handlers As Type(), repository As RfcCustomRepository) As RfcServer
         Return New RfcServer(configuration.GetParameters(serverName), handlers, repository)
      End Function
   End Class

   ''' <summary>
   ''' Listens for XML over HTTP itself in this stub, unlike the library's server, which registers
   ''' at the gateway and takes calls over the RFC protocol.
   ''' </summary>
   Public Class RfcServer
      Private ReadOnly listener As New HttpListener
      Private ReadOnly programId As String
      Private ReadOnly traceLevel As Integer
      Private ReadOnly repository As RfcCustomRepository
      Private ReadOnly handlers As New Dictionary(Of String, MethodInfo)
      Private callsInProgress As Integer

      Friend Sub New(parameters As RfcConfigParameters, handlerTypes As Type(), repository As RfcCustomRepository)
         Dim service = parameters(RfcConfigParameters.GatewayService)
         listener.Prefixes.Add("http://" & parameters(RfcConfigParameters.GatewayHost) & ":" & If(service.StartsWith("sapgw"), "33" & service.Substring(5), service) & "/")
         programId = parameters(RfcConfigParameters.ProgramID)
         traceLevel = If(parameters.ContainsKey(RfcConfigParameters.Trace), CInt(parameters(RfcConfigParameters.Trace)), 0)
         Me.repository = repository
         For Each method In handlerTypes.SelectMany(Function(t) t.GetMethods())
            Dim attribute = method.GetCustomAttribute(Of RfcServerFunctionAttribute)()
            If attribute IsNot Nothing Then handlers(attribute.Name) = method
         Next
      End Sub

      Public Sub Start()
         listener.Start()
         Dim thread As New Thread(AddressOf Listen) With {.IsBackground = True}
         thread.Start()
      End Sub

      ''' <summary>Stops listening; unless aborted, after the calls in progress have answered.</summary>
      Public Sub Shutdown(aborted As Boolean)
         While Not aborted AndAlso callsInProgress > 0
            Thread.Sleep(50)
         End While
         listener.Close()
      End Sub

      Private Sub Listen()
         Try
            While True
               Dim context = listener.GetContext()
               Interlocked.Increment(callsInProgress)
               ThreadPool.QueueUserWorkItem(Sub() Serve(context))
            End While
         Catch ex As Exception
            ' the listener was closed
         End Try
      End Sub

      Private Sub Serve(context As HttpListenerContext)
         Try
            Dim parts = context.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
            Dim metadata = If(parts.Length = 2 AndAlso parts(0) = programId, repository.GetFunctionMetadata(parts(1)), Nothing)
            If metadata Is Nothing OrElse Not handlers.ContainsKey(metadata.Name) Then
               Answer(context, 404, "unknown program ID or function")
               Return
            End If
            Dim [function] As New RfcFunction(metadata)
            Using reader As New StreamReader(context.Request.InputStream)
               [function].Read(XElement.Parse(reader.ReadToEnd()))
            End Using
            If traceLevel > 0 Then
               ' This stub's trace is a single line per call in one fixed file.
               File.AppendAllText(Path.Combine(RfcTrace.TraceDirectory, "rfc_server_trace.log"), Now.ToString("s") & " " & programId & " " & metadata.Name & vbNewLine)
            End If
            handlers(metadata.Name).Invoke(Nothing, New Object() {New RfcServerContext, [function]})
            Answer(context, 200, [function].Write().ToString())
         Catch ex As Exception
            Answer(context, 500, If(TypeOf ex Is TargetInvocationException, ex.InnerException.Message, ex.Message))
         Finally
            Interlocked.Decrement(callsInProgress)
         End Try
      End Sub

      Private Shared Sub Answer(context As HttpListenerContext, status As Integer, message As String)
         Dim body = System.Text.Encoding.UTF8.GetBytes(message)
         context.Response.StatusCode = status
         context.Response.ContentType = If(status = 200, "text/xml", "text/plain")
         context.Response.OutputStream.Write(body, 0, body.Length)
         context.Response.Close()
      End Sub
   End Class

End Namespace
