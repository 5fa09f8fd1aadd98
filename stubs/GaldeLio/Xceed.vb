' Stand-in for Xceed.Wpf.Toolkit's Licenser (Extended WPF Toolkit is not served here). It holds the
' key that is set and validates none.
Namespace Xceed.Wpf.Toolkit

    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class

End Namespace
