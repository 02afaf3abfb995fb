' Stand-in for FIBITMAP of FreeImage's .NET wrapper (FreeImageAPI), which no package registry
' here serves. Module1 only declares a field of this type and calls none of its members.
Namespace FreeImageAPI
    Public Class FIBITMAP
    End Class
End Namespace
