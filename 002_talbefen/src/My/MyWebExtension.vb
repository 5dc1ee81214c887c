#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' 用于定义可用于 My 命名空间中 Web 项目类型的
    ''' 属性的模块。
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWebExtension
        ''' <summary>
        ''' Each provider hands out its object through GetInstance and creates it on first request,
        ''' so the Computer, User and Log properties below never construct these objects themselves.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.ServerComputer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.WebUser)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.AspLog)
        ''' <summary>
        ''' 返回有关托管 Web 应用程序的信息。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.ServerComputer
            Get
                ' Returns the instance the provider holds, so callers share it instead of creating
                ' their own ServerComputer.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' 返回 Web 用户信息。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.WebUser
            Get
                ' Same pattern as Computer: the WebUser comes from its provider, not from the
                ' request context directly.
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' 返回 Request 对象。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.ComponentModel.Design.HelpKeyword("My.Request")> _
        Friend ReadOnly Property Request() As Global.System.Web.HttpRequest
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' HttpContext.Current is Nothing outside an ASP.NET request, such as on a
                ' background thread or in startup code. It is read once into a local so the check
                ' and the use refer to the same object.
                Dim CurrentContext As Global.System.Web.HttpContext = Global.System.Web.HttpContext.Current
                If CurrentContext IsNot Nothing Then
                    Return CurrentContext.Request
                End If
                ' Callers must be ready for Nothing here. Reading Request outside a request gives
                ' no object rather than an exception.
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' 返回 Response 对象。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
         <Global.System.ComponentModel.Design.HelpKeyword("My.Response")> _
         Friend ReadOnly Property Response() As Global.System.Web.HttpResponse
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' Uses the same null guard as Request, capturing the current context once.
                Dim CurrentContext As Global.System.Web.HttpContext = Global.System.Web.HttpContext.Current
                If CurrentContext IsNot Nothing Then
                    Return CurrentContext.Response
                End If
                ' Outside a request this yields Nothing, so code that writes output must check the
                ' result before using it.
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' 返回 Asp 日志对象。
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.AspLog
            Get
                ' The AspLog comes from its provider like Computer and User, so every read of
                ' My.Log gets the provider's instance.
                Return s_Log.GetInstance()
            End Get
        End Property
     End Module
End Namespace

#End If
