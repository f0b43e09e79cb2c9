''' <summary>
''' Lets the user drive the one AudioLoopThru that Application shares: the start and stop buttons
''' and the mute check box each call it with the Ui reason, and the mute state comes from whether
''' the box is checked. The title comes from ApplicationFunctions.GetApplicationTitle. The window
''' opens minimized when the silent command-line flag is set, and Settings shows a modal dialog
''' owned by this window.
''' </summary>
Public Class MainWindow

    Public ReadOnly Property LoopThru As AudioLoopThru
        Get
            Return Application.SharedLoopThru
        End Get
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        Me.Title = ApplicationFunctions.GetApplicationTitle()
        If My.Application._CmdLineSilent Then Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub StartButton_Click(sender As Object, e As RoutedEventArgs) Handles StartButton.Click
        LoopThru.Startup(AudioLoopThru.ReasonEnum.Ui)
    End Sub

    Private Sub StopButton_Click(sender As Object, e As RoutedEventArgs) Handles StopButton.Click
        LoopThru.Shutdown(AudioLoopThru.ReasonEnum.Ui)
    End Sub

    Private Sub MuteCheckBox_Click(sender As Object, e As RoutedEventArgs) Handles MuteCheckBox.Click
        LoopThru.SetMuting(MuteCheckBox.IsChecked = True, AudioLoopThru.ReasonEnum.Ui)
    End Sub

    Private Sub SettingsButton_Click(sender As Object, e As RoutedEventArgs) Handles SettingsButton.Click
        Dim dialog As New SettingsWindow With {.Owner = Me}
        dialog.ShowDialog()
    End Sub

End Class
