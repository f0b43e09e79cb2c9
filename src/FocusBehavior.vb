Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class FocusBehavior

    ''' <summary>
    ''' Attached Boolean with a default of False; only a change to True has any effect, through
    ''' OnFocusFirstPropertyChanged.
    ''' </summary>
    Public Shared ReadOnly FocusFirstProperty As DependencyProperty _
     = DependencyProperty.RegisterAttached _
     ("FocusFirst", GetType(Boolean), GetType(FocusBehavior),
     New PropertyMetadata(False, AddressOf OnFocusFirstPropertyChanged))


    Public Shared Function GetFocusFirst(ByVal control As Control) _
     As Boolean
        Return CBool(control.GetValue(FocusFirstProperty))
    End Function

    Public Shared Sub SetFocusFirst(ByVal control As Control, _
     ByVal value As Boolean)
        control.SetValue(FocusFirstProperty, value)
    End Sub

    Private Shared Sub OnFocusFirstPropertyChanged _
     (ByVal obj As DependencyObject, ByVal args As _
     DependencyPropertyChangedEventArgs)
        Dim ctrl As Control = TryCast(obj, Control)

        If ctrl IsNot Nothing AndAlso TypeOf args.NewValue Is Boolean _
         AndAlso CBool(args.NewValue) Then
            ' Focus is moved on Loaded so that the control's content is part of the visual tree
            ' and can take focus.
            AddHandler ctrl.Loaded, _
             Sub(sender, e)
                 ' ContextIdle priority runs the move after pending layout and render work, and a
                 ' First traversal request targets the first focusable element inside the control.
                 ctrl.Dispatcher.Invoke(New Action(Sub()
                                                       ctrl.MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.First))
                                                   End Sub),
                   System.Windows.Threading.DispatcherPriority.ContextIdle)
             End Sub
        End If
    End Sub

    ''' <summary>
    ''' Private constructor because the class only holds shared members.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
