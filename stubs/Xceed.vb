' Stand-in for Xceed's commercial toolkit licensing class, which NuGet doesn't serve here: it holds
' the key that the programs set at start.
Namespace Xceed.Wpf.Toolkit
    Public Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace
