' Stand-in for PeterBlum's date package (not served by any registry): only the licensing setting
' that MainP.InitPDP assigns. It stores the value and makes or checks no key.
Namespace PeterBlum.PetersDatePackage
    Public NotInheritable Class Globals
        Public Shared Property Licensing As String
    End Class
End Namespace
