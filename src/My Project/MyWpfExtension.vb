Namespace My

    ''' <summary>My.Application for WPF: the running application as the project's own Application class.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MyWpfExtension
        Friend ReadOnly Property Application() As Global.GaldeLio.AudioLoopThru5.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.GaldeLio.AudioLoopThru5.Application)
            End Get
        End Property
    End Module

End Namespace
