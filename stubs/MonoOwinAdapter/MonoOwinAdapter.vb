' Host stand-in, not the project's code: adapts Katana 3.0.1 and SignalR to Mono 6.8's System.Web,
' then hands over to the project's own Startup. On IIS the project runs without it.
<Assembly: OwinStartup(GetType(MonoOwinAdapter.AdapterStartup))>
<Assembly: PreApplicationStartMethod(GetType(MonoOwinAdapter.AdapterStartup), "RegisterModule")>

Public Class AdapterStartup
    Private Const HTTP_CONTEXT_KEY As String = "MonoOwinAdapter.HttpContext"

    Public Sub Configuration(app As IAppBuilder)
        AppBuilderUseExtensions.Use(app,
            Function(ctx As IOwinContext, nextStage As Func(Of Task)) As Task
                ' Mono has no HttpResponse.BeginFlush, which Katana's FlushAsync calls.
                ctx.Response.Body = New SyncFlushStream(ctx.Response.Body)
                ' Mono's version adds Connection: keep-alive to an answer with no length, which then never ends.
                ctx.Environment("systemweb.DisableResponseCompression") = New Action(Sub()
                                                                                       End Sub)
                ' Hub methods run without HttpContext.Current; HubContextModule restores it from here.
                ctx.Environment(HTTP_CONTEXT_KEY) = HttpContext.Current
                Return nextStage()
            End Function)
        Microsoft.AspNet.SignalR.GlobalHost.HubPipeline.AddModule(New HubContextModule())
        Call New LineQueueTicketingDisplay.Startup().Configuration(app)
    End Sub

    Public Shared Sub RegisterModule()
        HttpApplication.RegisterModule(GetType(EndRequestContextModule))
    End Sub

    Private Class HubContextModule
        Inherits Microsoft.AspNet.SignalR.Hubs.HubPipelineModule

        Protected Overrides Function OnBeforeIncoming(context As Microsoft.AspNet.SignalR.Hubs.IHubIncomingInvokerContext) As Boolean
            HttpContext.Current = TryCast(context.Hub.Context.Request.Environment(HTTP_CONTEXT_KEY), HttpContext)
            Return MyBase.OnBeforeIncoming(context)
        End Function
    End Class

    ''' <summary>
    ''' Mono runs EndRequest of an OWIN request with HttpContext.Current = Nothing; this module's
    ''' handler runs before Global.asax's and gives it back.
    ''' </summary>
    Public Class EndRequestContextModule
        Implements IHttpModule

        Public Sub Init(app As HttpApplication) Implements IHttpModule.Init
            AddHandler app.EndRequest, Sub(sender, e) If HttpContext.Current Is Nothing Then HttpContext.Current = app.Context
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

    Private Class SyncFlushStream
        Inherits Stream
        Private ReadOnly m_sInner As Stream

        Public Sub New(sInner As Stream)
            m_sInner = sInner
        End Sub

        Public Overrides Function FlushAsync(cancellationToken As Threading.CancellationToken) As Task
            m_sInner.Flush()
            Return Task.FromResult(0)
        End Function

        Public Overrides ReadOnly Property CanRead As Boolean = False
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = True
        Public Overrides ReadOnly Property Length As Long
            Get
                Return m_sInner.Length
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Return m_sInner.Position
            End Get
            Set(value As Long)
                m_sInner.Position = value
            End Set
        End Property
        Public Overrides Sub Flush()
            m_sInner.Flush()
        End Sub
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Return m_sInner.Read(buffer, offset, count)
        End Function
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Return m_sInner.Seek(offset, origin)
        End Function
        Public Overrides Sub SetLength(value As Long)
            m_sInner.SetLength(value)
        End Sub
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            m_sInner.Write(buffer, offset, count)
        End Sub
        Public Overrides Function WriteAsync(buffer() As Byte, offset As Integer, count As Integer, cancellationToken As Threading.CancellationToken) As Task
            Return m_sInner.WriteAsync(buffer, offset, count, cancellationToken)
        End Function
    End Class
End Class
