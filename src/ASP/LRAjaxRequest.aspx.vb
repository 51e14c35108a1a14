' Serves the LabResult AJAX page by running the request logic inherited from LRAjaxRequest inside
' the ASP.NET page pipeline. The constructor sets the page's virtual path, builds the
' file-dependency list once per process through shared fields, and raises the script timeout.
' FrameworkInitialize then sets culture, attaches those dependencies and turns on request
' validation.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web.Services
Namespace ASP
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class labresult_lrajaxrequest_aspx
        Inherits Global.LRAjaxRequest

        ''' <summary>
        ''' Shared by every instance, so only the first construction builds the dependency list.
        ''' </summary>
        Private Shared __initialized As Boolean
        Private Shared __fileDependencies As Object

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/LabResult/LRAjaxRequest.aspx"
            If Not __initialized Then
                Dim dependencies(1) As String
                dependencies(0) = "~/LabResult/LRAjaxRequest.aspx"
                dependencies(1) = "~/LabResult/LRAjaxRequest.aspx.vb"
                __fileDependencies = GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is in seconds, so 30000000 is about 347 days and long requests are
            ' effectively never cut off.
            Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                ' False stops handlers like Page_Load being wired up by name, so events must be
                ' attached explicitly.
                Return False
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As labresult_lrajaxrequest_aspx)
            ' No controls are added; only culture is set up.
            InitializeCulture()
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            __BuildControlTree(Me)
            AddWrappedFileDependencies(__fileDependencies)
            ' Form, query string and cookie values are checked when read, and dangerous-looking
            ' input throws an exception.
            Request.ValidateInput()
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return 5381
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
