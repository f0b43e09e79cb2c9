' Stand-in for the maker's GaldeLio.Common5 telemetry library (not served): instead of sending events
' to Application Insights and App Center, it writes each event with its properties to System.Diagnostics.Trace.
Imports System.Windows

Namespace GaldeLio.Common5

    Public Class Metrics

        Private ReadOnly _Source As String

        ''' <summary>The Boolean and the keys belong to the telemetry services: the stand-in keeps them out and writes every event.</summary>
        Public Sub New(ByVal app As Object, ByVal serviceOption As Boolean)
            _Source = app.GetType().Name
        End Sub

        Public Sub InitializeApplication(ByVal key As String, ByVal secret As String)
            WriteEvent(_Source, "ApplicationStart", Nothing, Nothing)
        End Sub

        Public Sub TrackEvent(ByVal name As String, ByVal properties As Dictionary(Of String, String), ByVal metrics As Dictionary(Of String, Double))
            WriteEvent(_Source, name, properties, metrics)
        End Sub

        Public Sub Shutdown(ByVal e As ExitEventArgs)
            WriteEvent(_Source, "ApplicationExit", GetPropertiesFromPairsArray({"exitCode", e.ApplicationExitCode}), Nothing)
        End Sub

        Public Shared Sub AppCenterTrackEvent(ByVal name As String, ByVal properties As Dictionary(Of String, String))
            WriteEvent("AppCenter", name, properties, Nothing)
        End Sub

        ''' <summary>Builds the properties from an array of name, value, name, value...</summary>
        Public Shared Function GetPropertiesFromPairsArray(ByVal pairs As Object()) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For i As Integer = 0 To pairs.Length - 2 Step 2
                result(CStr(pairs(i))) = If(pairs(i + 1) Is Nothing, "", Convert.ToString(pairs(i + 1), Globalization.CultureInfo.InvariantCulture))
            Next
            Return result
        End Function

        Private Shared Sub WriteEvent(ByVal source As String, ByVal name As String, ByVal properties As Dictionary(Of String, String), ByVal metrics As Dictionary(Of String, Double))
            Dim parts As New List(Of String)
            If properties IsNot Nothing Then parts.AddRange(properties.Select(Function(p) p.Key & "=" & p.Value))
            If metrics IsNot Nothing Then parts.AddRange(metrics.Select(Function(m) m.Key & "=" & m.Value.ToString(Globalization.CultureInfo.InvariantCulture)))
            Trace.WriteLine(source & ": " & name & " " & String.Join(", ", parts))
        End Sub

        Public Class ObjectWatcher
            Private ReadOnly _Source As String

            Public Sub New(ByVal obj As Object)
                _Source = obj.GetType().Name
            End Sub

            Public Sub TrackEvent(ByVal name As String, ByVal properties As Dictionary(Of String, String), ByVal metrics As Dictionary(Of String, Double))
                WriteEvent(_Source, name, properties, metrics)
            End Sub

            Public Sub AppCenterTrackEvent(ByVal name As String, ByVal properties As Dictionary(Of String, String))
                WriteEvent("AppCenter " & _Source, name, properties, Nothing)
            End Sub
        End Class

        Public Class WindowWatcher
            Private ReadOnly _Source As String

            Public Sub New(ByVal window As Window)
                _Source = window.GetType().Name
            End Sub

            Public Sub UserClickedOk()
                WriteEvent(_Source, "UserClickedOk", Nothing, Nothing)
            End Sub

            Public Sub UserClickedCancel()
                WriteEvent(_Source, "UserClickedCancel", Nothing, Nothing)
            End Sub
        End Class

    End Class

End Namespace
