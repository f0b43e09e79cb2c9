' Stand-in for Xceed.Wpf.Toolkit (not served): only the licence key that the program sets. It holds the key and nothing more.
Namespace Xceed.Wpf.Toolkit

    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class

End Namespace
