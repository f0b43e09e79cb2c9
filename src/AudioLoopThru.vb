Imports System.ComponentModel
Imports GaldeLio.Common5
Imports NAudio
Imports NAudio.CoreAudioApi
Imports NAudio.Wave

''' <summary>
''' Routes audio from a WASAPI capture device into a BufferedWaveProvider that a WasapiOut plays on
''' a render device. It exposes the devices, running state, mute, volume and peak levels as
''' change-notifying properties, and records each start, stop and mute change with a reason.
''' </summary>
Public Class AudioLoopThru
    Implements INotifyPropertyChanged, IDisposable


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Holds all metrics logic for this class
    ''' </summary>
    ''' <remarks></remarks>
    Private ObjectMetrics As New Common5.Metrics.ObjectWatcher(Me)


#Region "Buffer Size"
    ''' <summary>
    ''' Startup maps these to output latencies: Short is 50 ms, Medium is 100 ms, Long is 250 ms.
    ''' </summary>
    Public Enum BufferSizeEnum
        [Short]
        Medium
        [Long]
    End Enum

    Private _BufferSize As BufferSizeEnum = BufferSizeEnum.Medium
    Public Property BufferSize As BufferSizeEnum
        Get
            Return _BufferSize
        End Get
        Set
            ' The event is raised only on a real change. A new size is used only by the next
            ' Startup, not by a loop that is already running.
            If Not _BufferSize.Equals(Value) Then
                _BufferSize = Value
                NotifyPropertyChanged("BufferSize")
            End If
        End Set
    End Property
#End Region

#Region "Audio Devices"
    ''' <summary>
    ''' The enumerator is kept for the object's lifetime and disposed in Dispose(disposing).
    ''' </summary>
    Private _WasApiDeviceEnumerator As MMDeviceEnumerator
    Public Property AllWasInDevices As MMDeviceCollection
        Get
            Return _AllWasInDevices
        End Get
        Set
            ' The Nothing check makes the first assignment always raise PropertyChanged. After
            ' that, Equals decides whether the value has changed.
            If _AllWasInDevices Is Nothing OrElse Not _AllWasInDevices.Equals(Value) Then
                _AllWasInDevices = Value
                NotifyPropertyChanged("AllWasInDevices")
            End If
        End Set
    End Property
    Private _AllWasInDevices As MMDeviceCollection
    Public Property AllWasOutDevices As MMDeviceCollection
        Get
            Return _AllWasOutDevices
        End Get
        Set
            If _AllWasOutDevices Is Nothing OrElse Not _AllWasOutDevices.Equals(Value) Then
                _AllWasOutDevices = Value
                NotifyPropertyChanged("AllWasOutDevices")
            End If
        End Set
    End Property
    Private _AllWasOutDevices As MMDeviceCollection

    Public Property WasApiInDevice As MMDevice
        Get
            Return _WasApiInDevice
        End Get
        Set
            If _WasApiInDevice Is Nothing OrElse Not _WasApiInDevice.Equals(Value) Then
                _WasApiInDevice = Value
                NotifyPropertyChanged("WasApiInDevice")
            End If
        End Set
    End Property
    Private _WasApiInDevice As MMDevice
    Public Property WasApiOutDevice As MMDevice
        Get
            Return _WasApiOutDevice
        End Get
        Set
            If _WasApiOutDevice Is Nothing OrElse Not _WasApiOutDevice.Equals(Value) Then
                _WasApiOutDevice = Value
                NotifyPropertyChanged("WasApiOutDevice")
            End If
        End Set
    End Property
    Private _WasApiOutDevice As MMDevice

    Public Sub New()
        _WasApiDeviceEnumerator = New MMDeviceEnumerator
        ' Only active endpoints are listed. If there are none, FirstOrDefault leaves the device as
        ' Nothing, and Startup will then fail inside its Try and be reported.
        AllWasInDevices = _WasApiDeviceEnumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
        WasApiInDevice = AllWasInDevices.FirstOrDefault
        AllWasOutDevices = _WasApiDeviceEnumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
        WasApiOutDevice = AllWasOutDevices.FirstOrDefault
    End Sub
#End Region

    ''' <summary>
    ''' Measures the time from the last successful Startup to the next Shutdown. It is reported as
    ''' DurationMs.
    ''' </summary>
    Private RunningDuration As New Stopwatch

#Region "Running Status"
    Public Sub Startup(ByVal reason As ReasonEnum)
        ' Startup does nothing while a capture exists, so a repeated START does not rebuild a
        ' running loop.
        If _WasApiIn Is Nothing Then
            Try
                _WasApiIn = New NAudio.CoreAudioApi.WasapiCapture(WasApiInDevice, True, 10)
                AddHandler _WasApiIn.DataAvailable, AddressOf WasApiIn_DataAvailable
                ' The buffer uses the capture's wave format, so the output plays exactly what is
                ' recorded. If playback falls behind, extra samples are dropped instead of the add
                ' failing.
                _WasApiBuffer = New BufferedWaveProvider(_WasApiIn.WaveFormat) With {.DiscardOnBufferOverflow = True}

                Dim bufferMs As Integer = 100
                Select Case Me.BufferSize
                    Case BufferSizeEnum.Short : bufferMs = 50
                    Case BufferSizeEnum.Medium : bufferMs = 100
                    Case BufferSizeEnum.Long : bufferMs = 250
                End Select

                _WasApiOut = New WasapiOut(WasApiOutDevice, NAudio.CoreAudioApi.AudioClientShareMode.Shared, True, bufferMs)

                ' Init must be called before Play, and before AudioStreamVolume and
                ' OutputWaveFormat are used below.
                _WasApiOut.Init(_WasApiBuffer)

                'Set the volume on all channels
                For x As Integer = 1 To _WasApiOut.OutputWaveFormat.Channels()
                    ' Channel indices start at zero. The current mute state wins over Volume, so a
                    ' loop started while muted begins silent.
                    _WasApiOut.AudioStreamVolume.SetChannelVolume(x - 1, If(_IsMuting, 0.0F, Me.Volume))
                Next

                ' Recording begins before playback, so the buffer starts filling as soon as the
                ' output asks for data.
                _WasApiIn.StartRecording()
                _WasApiOut.Play()
                RunningDuration.Restart()

                Dim EventProperties As Dictionary(Of String, String) = Metrics.GetPropertiesFromPairsArray({"reason", reason.ToString})
                ObjectMetrics.TrackEvent("Startup", EventProperties, Nothing)
                ObjectMetrics.AppCenterTrackEvent("Startup", EventProperties)

                ' IsRunning becomes True only after every step above has succeeded.
                Me.IsRunning = True
            Catch ex As Exception
                Shutdown(reason) 'release what was built, so that a later start tries again
                ErrorFunctions.ReportError("starting the audio loop-through", ex, False)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Each resource is released in its own Try, so a failure releasing one does not stop the rest.
    ''' Fields that are Nothing are skipped, which lets Startup's error path and Dispose call this
    ''' at any time.
    ''' </summary>
    Public Sub Shutdown(ByVal reason As ReasonEnum)
        Try
            If _WasApiIn IsNot Nothing Then
                _WasApiIn.StopRecording()
                ' The handler is detached before disposal so the capture stops feeding
                ' _WasApiBuffer, which is cleared and released below.
                RemoveHandler _WasApiIn.DataAvailable, AddressOf WasApiIn_DataAvailable
                _WasApiIn.Dispose()
                _WasApiIn = Nothing
            End If
        Catch ex As Exception
        End Try

        Try
            If _WasApiOut IsNot Nothing Then
                _WasApiOut?.Stop()
                _WasApiOut?.Dispose()
                _WasApiOut = Nothing
            End If
        Catch ex As Exception
        End Try

        Try
            _WasApiBuffer?.ClearBuffer()
            _WasApiBuffer = Nothing
        Catch ex As Exception
        End Try

        RunningDuration.Stop()
        ' DurationMs is the time elapsed since the last Restart in Startup. It is stopped here and
        ' reported with the reason.
        Dim EventProperties As Dictionary(Of String, String) = Metrics.GetPropertiesFromPairsArray({"reason", reason.ToString, "DurationMs", RunningDuration.ElapsedMilliseconds})
        ObjectMetrics.TrackEvent("Shutdown", EventProperties, Nothing)
        ObjectMetrics.AppCenterTrackEvent("Shutdown", EventProperties)

        'Reset the levels
        Me.ActualLevels = New Multimedia5.LevelsStructure

        Me.IsRunning = False
    End Sub

    Public Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
        Set
            If Not _IsRunning.Equals(Value) Then
                _IsRunning = Value
                NotifyPropertyChanged("IsRunning")
            End If
        End Set
    End Property
    Private _IsRunning As Boolean

    Private _WasApiIn As WasapiCapture
    Private _WasApiBuffer As BufferedWaveProvider
    Private _WasApiOut As WasapiOut

    ''' <summary>
    ''' Raw bytes go to the buffer that WasapiOut reads from. The same bytes are then scanned for
    ''' per-channel peaks.
    ''' </summary>
    Private Sub WasApiIn_DataAvailable(sender As Object, e As WaveInEventArgs)
        _WasApiBuffer.AddSamples(e.Buffer, 0, e.BytesRecorded)

        'Calculate the Levels
        Dim LeftPeak As Single = 0
        Dim RightPeak As Single = 0

        Dim buffer As New WaveBuffer(e.Buffer)
        ' The bytes are read as 32-bit floats, 4 bytes each. The step equals the channel count, so
        ' x lands on the first sample of each frame. For example, 480 bytes of stereo gives 120
        ' floats, and x runs 0, 2, …, 118.
        For x As Integer = 0 To e.BytesRecorded / 4 - 1 Step _WasApiIn.WaveFormat.Channels

            Dim leftValue As Single = buffer.FloatBuffer(x)
            If leftValue < 0 Then leftValue = -leftValue
            If leftValue > LeftPeak Then LeftPeak = leftValue

            If _WasApiIn.WaveFormat.Channels > 1 Then
                ' In interleaved data, the right sample follows the left one. Channels after the
                ' second are not read.
                Dim rightValue As Single = buffer.FloatBuffer(x + 1)
                If rightValue < 0 Then rightValue = -rightValue
                If rightValue > RightPeak Then RightPeak = rightValue
            End If

        Next

        ' For mono input, the single channel's peak is shown as both left and right.
        If _WasApiIn.WaveFormat.Channels = 1 Then RightPeak = LeftPeak

        ' Peaks are scaled to a 0 to 100 range. For example, a peak of 0.5 becomes 50.
        Me.ActualLevels = New Multimedia5.LevelsStructure(LeftPeak * 100, RightPeak * 100)

    End Sub

#End Region


#Region "Audio Muting"
    ''' <summary>
    ''' The event is tracked on every call, even when IsMuting already holds newValue and its setter
    ''' does nothing.
    ''' </summary>
    Public Sub SetMuting(ByVal newValue As Boolean, ByVal reason As ReasonEnum)
        Me.IsMuting = newValue
        Dim EventProperties As Dictionary(Of String, String) = Metrics.GetPropertiesFromPairsArray({"reason", reason.ToString, "isMuting", newValue.ToString})
        ObjectMetrics.TrackEvent("SetMuting", EventProperties, Nothing)
        ObjectMetrics.AppCenterTrackEvent("SetMuting", EventProperties)
    End Sub

    ''' <summary>
    ''' The setter is private, so outside callers must go through SetMuting, which records a reason.
    ''' </summary>
    Public Property IsMuting As Boolean
        Get
            Return _IsMuting
        End Get
        Private Set

            If Not _IsMuting.Equals(Value) Then
                _IsMuting = Value

                'Mute Audio
                If _WasApiOut IsNot Nothing Then
                    For x As Integer = 1 To _WasApiOut.OutputWaveFormat.Channels()
                        _WasApiOut.AudioStreamVolume.SetChannelVolume(x - 1, If(_IsMuting, 0.0F, Me.Volume))
                    Next
                End If

                NotifyPropertyChanged("IsMuting")
            End If

        End Set
    End Property
    Private _IsMuting As Boolean
    Public Property Volume As Single
        Get
            Return _Volume
        End Get
        Set
            ' While muted, this writes zero again. The new value is stored and reaches the device
            ' when unmuting, because the IsMuting setter reads Volume.
            If Not _Volume.Equals(Value) Then
                _Volume = Value

                'Set audio volume (if already muted, then NO-OP)
                If _WasApiOut IsNot Nothing Then
                    For x As Integer = 1 To _WasApiOut.OutputWaveFormat.Channels()
                        _WasApiOut.AudioStreamVolume.SetChannelVolume(x - 1, If(_IsMuting, 0.0F, Me.Volume))
                    Next
                End If

                NotifyPropertyChanged("Volume")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The default of 1 is full volume on each channel.
    ''' </summary>
    Private _Volume As Single = 1

    ''' <summary>
    ''' The reason is recorded with Startup, Shutdown and SetMuting metrics to show which path
    ''' triggered the change.
    ''' </summary>
    Public Enum ReasonEnum

        Startup

        SettingsChange

        Ui

        Tcp

        API

    End Enum
#End Region

#Region "Levels"
    Public Property ActualLevels As Multimedia5.LevelsStructure
        Get
            Return _ActualLevels
        End Get
        Set
            ' This relies on the structure's Equals, so the UI is notified only when the peak
            ' values differ.
            If Not _ActualLevels.Equals(Value) Then
                _ActualLevels = Value
                NotifyPropertyChanged("ActualLevels")
            End If
        End Set
    End Property
    Private _ActualLevels As Multimedia5.LevelsStructure

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                ' Dispose stops any running loop with the Ui reason before releasing the device
                ' enumerator.
                Shutdown(ReasonEnum.Ui)

                _WasApiDeviceEnumerator?.Dispose()
                _WasApiDeviceEnumerator = Nothing

            End If
        End If
        ' The flag is set even when disposing is False, so later calls to Dispose do nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
