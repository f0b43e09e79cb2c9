' Stand-in for the maker's general helpers in namespace GaldeLio (not served): only the members the program calls.
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Windows

Namespace GaldeLio

    Public NotInheritable Class General
        Private Shared _InstanceMutex As Mutex

        ''' <summary>True when another instance holds the named mutex; else this instance takes it and keeps it while it runs.</summary>
        Public Shared Function IsApplicationAlreadyRunning(ByVal warnUser As Boolean) As Boolean
            Dim createdNew As Boolean
            Dim instanceMutex As New Mutex(True, "Local\" & ApplicationFunctions.GetApplicationTitle(), createdNew)
            If createdNew Then
                _InstanceMutex = instanceMutex
                Return False
            End If
            instanceMutex.Dispose()
            If warnUser Then MessageBox.Show("This application is already running.", ApplicationFunctions.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            Return True
        End Function
    End Class

    Public NotInheritable Class Debug
        Public Shared Sub InitDebug(ByVal args As List(Of String))
            Trace.WriteLine("Started with arguments: " & String.Join(" ", args))
        End Sub
    End Class

    Public NotInheritable Class ApplicationFunctions
        ''' <summary>The entry assembly's title, else its name.</summary>
        Public Shared Function GetApplicationTitle() As String
            Dim entry As Assembly = If(Assembly.GetEntryAssembly(), Assembly.GetCallingAssembly())
            Dim title = entry.GetCustomAttribute(Of AssemblyTitleAttribute)()
            Return If(title IsNot Nothing AndAlso title.Title <> "", title.Title, entry.GetName().Name)
        End Function
    End Class

    Public NotInheritable Class ErrorFunctions
        Public Shared Sub ReportError(ByVal whatWasBeingDone As String, ByVal ex As Exception, ByVal showDetails As Boolean)
            Trace.WriteLine("Error while " & whatWasBeingDone & ": " & ex.ToString())
            MessageBox.Show("There was a problem " & whatWasBeingDone & "." & vbCrLf & vbCrLf & If(showDetails, ex.ToString(), ex.Message),
                            ApplicationFunctions.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub
    End Class

    Public NotInheritable Class EnumFunctions
        ''' <summary>The value's DescriptionAttribute, else its name.</summary>
        Public Shared Function GetEnumDescription(ByVal value As Object) As String
            Dim field = value.GetType().GetField(value.ToString())
            Dim description = field?.GetCustomAttribute(Of ComponentModel.DescriptionAttribute)()
            Return If(description Is Nothing, value.ToString(), description.Description)
        End Function
    End Class

    Public Module ConversionFunctions
        Public Function ToInvariantString(ByVal value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function
    End Module

End Namespace
