Imports System.ComponentModel
Imports NAudio.CoreAudioApi
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports GaldeLio.Common5.Metrics

Public Class SettingsWindow
    Implements INotifyPropertyChanged

    'Property INPC Implementation
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    Private _WindowWatcher As WindowWatcher

    ''' <summary>
    ''' Exposes the application-wide loop-through instance, the same one OkButton_Click
    ''' reconfigures.
    ''' </summary>
    Public ReadOnly Property LoopThru As AudioLoopThru
        Get
            Return Application.SharedLoopThru
        End Get
    End Property

    Public Sub New()
        ' AutoStart and EnableHTTP are copied into their backing fields before
        ' InitializeComponent, so bindings created there read the saved values without raising
        ' change notifications.
        _WindowWatcher = New WindowWatcher(Me)
        _AutoStart = My.Settings.AutoStart
        _EnableHTTP = My.Settings.EnableHTTP

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.BufferSize = Application.SharedLoopThru.BufferSize

        'Initialize to ID of current device (by default, what is currently being used by LoopThru)
        Me.WasInDeviceID = Application.SharedLoopThru.WasApiInDevice.ID
        Me.WasOutDeviceID = Application.SharedLoopThru.WasApiOutDevice.ID

    End Sub

    ''' <summary>
    ''' WPF formats bound values as en-US unless Language is set, so the window's language is taken
    ''' from the current thread culture on each load.
    ''' </summary>
    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Handle language change
        Me.Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()

        Dim sets As MySettings = My.Settings
        Dim lt As AudioLoopThru = Application.SharedLoopThru

        ' Chosen IDs are matched case-insensitively against the devices the loop-through currently
        ' lists; a stale or null ID yields Nothing.
        Dim newIn As MMDevice = lt.AllWasInDevices.FirstOrDefault(Function(d) d.ID.Equals(WasInDeviceID, StringComparison.InvariantCultureIgnoreCase))
        Dim newOut As MMDevice = lt.AllWasOutDevices.FirstOrDefault(Function(d) d.ID.Equals(WasOutDeviceID, StringComparison.InvariantCultureIgnoreCase))

        ' A missing device shows a warning and returns before the loop-through or any setting is
        ' changed, leaving the window open.
        If newIn Is Nothing Then
            MessageBox.Show("You must select a valid Input device!", ApplicationFunctions.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If newOut Is Nothing Then
            MessageBox.Show("You must select a valid Output device!", ApplicationFunctions.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' Running state is captured before Shutdown, so the loop-through restarts with the new
        ' devices and buffer size only if it was running; one that was stopped before OK stays
        ' stopped.
        Dim restart As Boolean = lt.IsRunning
        lt.Shutdown(AudioLoopThru.ReasonEnum.SettingsChange)

        lt.WasApiInDevice = newIn
        lt.WasApiOutDevice = newOut
        lt.BufferSize = Me.BufferSize

        If restart Then lt.Startup(AudioLoopThru.ReasonEnum.SettingsChange)
        lt = Nothing


        sets.WasInDeviceID = Me.WasInDeviceID
        sets.WasOutDeviceID = Me.WasOutDeviceID
        sets.BufferSize = Me.BufferSize
        sets.AutoStart = Me.AutoStart
        ' Compared before EnableHTTP is assigned, since afterwards the two would always match; the
        ' listener itself is not restarted here.
        If sets.EnableHTTP <> Me.EnableHTTP Then
            MessageBox.Show("You will need to restart this application for changes to the HTTP listener to take effect", ApplicationFunctions.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If

        sets.EnableHTTP = Me.EnableHTTP


        sets = Nothing

        ' The button is disabled while My.Settings.Save writes the values, then enabled again.
        Me.OkButton.IsEnabled = False
        My.Settings.Save()
        Me.OkButton.IsEnabled = True

        ' Setting DialogResult closes the window when it was opened with ShowDialog and reports
        ' True to the caller.
        Me.DialogResult = True
    End Sub

    Private _WasInDeviceID As String
    Public Property WasInDeviceID As String
        Get
            Return _WasInDeviceID
        End Get
        Set(value As String)
            ' The backing field starts as Nothing, so an assignment then always stores and
            ' notifies, even of Nothing; after that, any differing value, including Nothing,
            ' raises WasInDeviceID.
            If _WasInDeviceID Is Nothing OrElse Not _WasInDeviceID.Equals(value) Then
                _WasInDeviceID = value
                NotifyPropertyChanged("WasInDeviceID")
            End If
        End Set
    End Property

    Private _WasOutDeviceID As String
    Public Property WasOutDeviceID As String
        Get
            Return _WasOutDeviceID
        End Get
        Set(value As String)
            ' Same rule as WasInDeviceID: a null field always takes the new value and notifies.
            If _WasOutDeviceID Is Nothing OrElse Not _WasOutDeviceID.Equals(value) Then
                _WasOutDeviceID = value
                NotifyPropertyChanged("WasOutDeviceID")
            End If
        End Set
    End Property


    Private _BufferSize As AudioLoopThru.BufferSizeEnum

    Public Property BufferSize As AudioLoopThru.BufferSizeEnum
        Get
            Return _BufferSize
        End Get
        Set(value As AudioLoopThru.BufferSizeEnum)
            ' Notifies only on a real change, so selecting the current buffer size again raises
            ' nothing.
            If Not _BufferSize.Equals(value) Then
                _BufferSize = value
                NotifyPropertyChanged("BufferSize")
            End If
        End Set
    End Property

    Private _AutoStart As Boolean
    Public Property AutoStart As Boolean
        Get
            Return _AutoStart
        End Get
        Set(value As Boolean)
            If Not _AutoStart.Equals(value) Then
                _AutoStart = value
                NotifyPropertyChanged("AutoStart")
            End If
        End Set
    End Property

    Private _EnableHTTP As Boolean
    Public Property EnableHTTP As Boolean
        Get
            Return _EnableHTTP
        End Get
        Set(value As Boolean)
            ' The constructor fills _EnableHTTP directly, so only later assignments go through
            ' this change check.
            If Not _EnableHTTP.Equals(value) Then
                _EnableHTTP = value
                NotifyPropertyChanged("EnableHTTP")
            End If
        End Set
    End Property
End Class
