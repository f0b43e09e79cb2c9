Imports System.Diagnostics
Imports System.Net
Imports System.Threading
Imports System.Windows
Imports Microsoft.Owin.Hosting
Imports Owin
Imports System.Web.Http

Public Module WebAppFn
    Friend Sub StartWebApp()
        ' The + host is the HttpListener wildcard for any host name on the port, and the listen
        ' prefix appends ApplicationBasePath and a slash to baseUri.
        Dim baseUri As String = String.Format("http://+:{0}/", ServerTcpPort.ToString())
        Dim applicationUrl As String = baseUri & String.Format("{0}/", ApplicationBasePath)
        Try
            _WebAppHost = WebApp.Start(Of StartupWebApp)(url:=applicationUrl)
        Catch hle As Exception When TypeOf hle?.InnerException Is HttpListenerException
            ' Only a start failure wrapping an HttpListenerException reaches this prompt;
            ' answering Yes requests the URL reservation for baseUri through netsh, while any
            ' other failure goes to the outer handler.
            If MessageBox.Show($"There was a problem starting the http listener for http Get commands, most likely due to security restrictions on the local pc.{vbCrLf}{vbCrLf}To correct this, run a Command Prompt 'as Administrator' and enter:{vbCrLf}{vbCrLf}  netsh http add urlacl url={baseUri} user=Everyone{vbCrLf}{vbCrLf}Alternatively, this application can try and run the command for you now - would you like it to try doing this for you?", ApplicationFunctions.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Try
                    ' The runas verb makes Windows ask for elevation; Process.Start does not wait
                    ' for netsh, so the one-second pause gives it time before the start is
                    ' retried.
                    Process.Start(New ProcessStartInfo("netsh.exe", $"http add urlacl url={baseUri} user=Everyone") With {.Verb = "runas"})
                    System.Threading.Thread.Sleep(TimeSpan.FromSeconds(1))
                    Try
                        _WebAppHost = WebApp.Start(Of StartupWebApp)(url:=applicationUrl)
                    Catch ex As Exception
                        ErrorFunctions.ReportError("attempting to re-request a web listener to allow this application to listen for HTTP requests, although a restart of the application might resolve this issue", ex, False)
                    End Try
                Catch ex As Exception
                    ErrorFunctions.ReportError("attempting to request Windows to allow this application to listen for HTTP requests", ex, False)
                End Try
            End If

        Catch ex As Exception
            ErrorFunctions.ReportError("starting the HTTP listener to listen for HTTP Get commands", ex, False)
        End Try
    End Sub

    Public Const ApplicationBasePath As String = "VelroVio/v1"
    Public Const ServerTcpPort As Integer = 6999
    ''' <summary>
    ''' Holds the host returned by WebApp.Start; disposing it stops the listener.
    ''' </summary>
    Private _WebAppHost As IDisposable

    Friend Class StartupWebApp
        ''' <summary>
        ''' WebApp.Start calls this to build the pipeline; Web API serves routes shaped
        ''' api/controller/action beneath the application base path.
        ''' </summary>
        Public Sub Configuration(app As IAppBuilder)
            Dim config As New HttpConfiguration()
            config.Routes.MapHttpRoute(name:="VelroVioApi", routeTemplate:="api/{controller}/{Action}")
            app.UseWebApi(config)
        End Sub
    End Class


End Module
