Imports System.Web.Http

''' <summary>
''' Interaction logic for Application.xaml
''' </summary>
Public Class Application

    Friend _CmdLineSilent As Boolean
    ''' <summary>
    ''' Shared across:
    ''' - the WPF UI via binding
    ''' - the TCP Listener
    ''' - the HTTP API
    '''  </summary>
    ''' <remarks></remarks>
    Friend Shared SharedLoopThru As New AudioLoopThru


    ''' <summary>
    ''' Set when an application shutdown has been requested.
    ''' </summary>
    ''' <remarks></remarks>
    Friend ShutdownInProgress As Boolean

    ''' <summary>
    ''' The listener port is 6922, held in an Int16, so any replacement port must fit in that type's
    ''' range.
    ''' </summary>
    Friend Const TCP_LISTEN_PORT As Int16 = 6922
    ''' <summary>
    ''' Incoming text is split into messages on each line feed, so a client sends one command per
    ''' line. Any carriage return that is left over is removed in the handler.
    ''' </summary>
    Friend Shared WithEvents TCPListener As New TCPListenerHost(TCP_LISTEN_PORT) With {.InboundMessageTerminator = vbLf}

    Friend AppMetrics As New Common5.Metrics(Me, False)

    ''' <summary>
    ''' Each message has carriage returns removed and is upper-cased before matching. For example,
    ''' "start\r" becomes "START". Text that matches no case is ignored.
    ''' </summary>
    Private Shared Sub TCPListener_MessagesReceived(ByVal sender As TCPListenerHost, ByVal e As TCPListenerHost.MessagesReceivedEventArgs) Handles TCPListener.MessagesReceived
        Dim Message As String
        For Each MessageTemp In e?.Messages
            Message = MessageTemp.Replace(vbCr, "").ToUpper
            Select Case Message
                Case "START"
                    ' START, STOP and EXIT go through DispatchService.Invoke. MUTE and UNMUTE call
                    ' SetMuting directly on the thread that raised the event.
                    DispatchService.Invoke(Sub()
                                               SharedLoopThru.Startup(AudioLoopThru.ReasonEnum.Tcp)
                                           End Sub)
                Case "STOP"
                    DispatchService.Invoke(Sub()
                                               SharedLoopThru.Shutdown(AudioLoopThru.ReasonEnum.Tcp)
                                           End Sub)
                Case "MUTE"
                    SharedLoopThru.SetMuting(True, AudioLoopThru.ReasonEnum.Tcp)
                Case "UNMUTE"
                    SharedLoopThru.SetMuting(False, AudioLoopThru.ReasonEnum.Tcp)
                Case "EXIT"
                    ' The exit request is recorded in both metrics sinks before the shutdown is
                    ' dispatched, tagged with the Tcp reason.
                    Dim EventProperties As Dictionary(Of String, String) = Common5.Metrics.GetPropertiesFromPairsArray({"reason", AudioLoopThru.ReasonEnum.Tcp.ToString})
                    My.Application.AppMetrics.TrackEvent("ExitRequest", EventProperties, Nothing)
                    Common5.Metrics.AppCenterTrackEvent("ExitRequest", EventProperties)

                    DispatchService.Invoke(Sub()
                                               ' ShutdownInProgress is set before Shutdown(0), so
                                               ' code that checks the flag can tell a requested
                                               ' exit from other closes.
                                               My.Application.ShutdownInProgress = True
                                               My.Application.Shutdown(0)
                                           End Sub)
            End Select
        Next
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' The search looks for "/silent" anywhere in the raw command line, including the
        ' executable path, not just among the parsed arguments.
        _CmdLineSilent = Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0

        Dim CmdArgs As List(Of String) = e.Args.ToList
        Debug.InitDebug(CmdArgs)
        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"

        ' A second instance marks itself as shutting down and exits with code -1. It does this
        ' before metrics, settings, the HTTP app or the TCP listener are started.
        If General.IsApplicationAlreadyRunning(True) Then
            ShutdownInProgress = True
            Me.Shutdown(-1)
            Exit Sub
        End If

        AppMetrics.InitializeApplication("YOUR-APPINSIGHTS-KEY", "YOUR-APPCENTER-SECRET")


        With My.Settings
            ' Upgrade brings forward previously saved settings. The flag is then cleared and saved
            ' so this runs only once.
            If .UpgradeRequired Then
                .Upgrade()
                .UpgradeRequired = False
                .Save()
            End If

            ' A saved device is looked up only when an ID is stored. The match on ID ignores case,
            ' and if the device is no longer active, the first active device chosen by the
            ' AudioLoopThru constructor stays selected.
            If String.CompareOrdinal(.WasInDeviceID, "") > 0 Then
                Dim WasApiInDevice As NAudio.CoreAudioApi.MMDevice = (SharedLoopThru.AllWasInDevices.FirstOrDefault(Function(d As NAudio.CoreAudioApi.MMDevice)
                                                                                                                         Return d.ID.Equals(My.Settings.WasInDeviceID, StringComparison.InvariantCultureIgnoreCase)
                                                                                                                     End Function))
                If WasApiInDevice IsNot Nothing Then SharedLoopThru.WasApiInDevice = WasApiInDevice
            End If
            If String.CompareOrdinal(.WasOutDeviceID, "") > 0 Then
                Dim WasApiOutDevice As NAudio.CoreAudioApi.MMDevice = (SharedLoopThru.AllWasOutDevices.FirstOrDefault(Function(d As NAudio.CoreAudioApi.MMDevice)
                                                                                                                           Return d.ID.Equals(My.Settings.WasOutDeviceID, StringComparison.InvariantCultureIgnoreCase)
                                                                                                                       End Function))
                If WasApiOutDevice IsNot Nothing Then SharedLoopThru.WasApiOutDevice = WasApiOutDevice
            End If

            ' The stored integer is cast to the enum by position: 0 is Short, 1 is Medium, 2 is
            ' Long. It takes effect at the next Startup.
            SharedLoopThru.BufferSize = CType(My.Settings.BufferSize, AudioLoopThru.BufferSizeEnum)
        End With

        If My.Settings.EnableHTTP Then
            StartWebApp()
        End If

        ' The TCP listener is started whether or not HTTP is enabled.
        TCPListener.Startup()

        ' Muting is applied before any Startup call, so Startup sets the initial channel volumes
        ' to zero.
        If Environment.CommandLine.IndexOf("/mute", StringComparison.InvariantCultureIgnoreCase) >= 0 Then SharedLoopThru.SetMuting(True, AudioLoopThru.ReasonEnum.Startup)

        ' The loop starts if AutoStart is set, or if "/Start" appears anywhere in the command
        ' line, matched without regard to case.
        If My.Settings.AutoStart Then
            SharedLoopThru.Startup(AudioLoopThru.ReasonEnum.Startup)
        ElseIf Environment.CommandLine.IndexOf("/Start", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            SharedLoopThru.Startup(AudioLoopThru.ReasonEnum.Startup)
        End If

    End Sub


    ''' <summary>
    ''' Device IDs are copied into settings before Dispose, because Dispose shuts the loop down. The
    ''' settings are then saved once, after the listener is stopped.
    ''' </summary>
    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit

        If SharedLoopThru IsNot Nothing Then
            'Persist these
            If SharedLoopThru?.WasApiInDevice IsNot Nothing Then My.Settings.WasInDeviceID = SharedLoopThru.WasApiInDevice.ID
            If SharedLoopThru?.WasApiOutDevice IsNot Nothing Then My.Settings.WasOutDeviceID = SharedLoopThru.WasApiOutDevice.ID
            SharedLoopThru.Dispose()
            SharedLoopThru = Nothing
        End If

        If TCPListener IsNot Nothing Then
            TCPListener.Shutdown()
            TCPListener = Nothing
        End If
        My.Settings.Save()

        ' Metrics are shut down last, so events raised by the Shutdown call inside Dispose are
        ' tracked first.
        AppMetrics.Shutdown(e)
    End Sub

End Class

''' <summary>
''' HTTP GET endpoints mirror the TCP commands on the shared AudioLoopThru, tagged with the API
''' reason. Each returns True once the call has been made. Startup failures are reported inside
''' AudioLoopThru and are not returned to the caller.
''' </summary>
Public Class AudioController
    Inherits System.Web.Http.ApiController

    <HttpGet>
    Public Function Mute() As Boolean
        My.Application.SharedLoopThru.SetMuting(True, AudioLoopThru.ReasonEnum.API)
        Return True
    End Function
    <HttpGet>
    Public Function UnMute() As Boolean
        My.Application.SharedLoopThru.SetMuting(False, AudioLoopThru.ReasonEnum.API)
        Return True
    End Function

    <HttpGet>
    Public Function [Stop]() As Boolean
        DispatchService.Invoke(Sub()
                                   My.Application.SharedLoopThru.Shutdown(AudioLoopThru.ReasonEnum.API)
                               End Sub)
        Return True
    End Function

    <HttpGet>
    Public Function Start() As Boolean
        DispatchService.Invoke(Sub()
                                   My.Application.SharedLoopThru.Startup(AudioLoopThru.ReasonEnum.API)
                               End Sub)
        Return True
    End Function

    <HttpGet>
    Public Function [Exit]() As Boolean
        ' This does the same as the TCP EXIT command: it tracks ExitRequest in both sinks, then
        ' sets ShutdownInProgress and shuts down through DispatchService.
        Dim EventProperties As Dictionary(Of String, String) = Common5.Metrics.GetPropertiesFromPairsArray({"reason", AudioLoopThru.ReasonEnum.API.ToString})
        My.Application.AppMetrics.TrackEvent("ExitRequest", EventProperties, Nothing)
        Common5.Metrics.AppCenterTrackEvent("ExitRequest", EventProperties)
        DispatchService.Invoke(Sub()
                                   My.Application.ShutdownInProgress = True
                                   My.Application.Shutdown(0)
                               End Sub)
        Return True
    End Function
End Class
