' Stand-in for the maker's AutoprovConsts, which can't be had: only what src/ reads.
Namespace AutoprovConsts
    Public Class Params
        ' The brand parameters that a key loses when branding is off.
        Public Shared ReadOnly BrandParams As String() = {"\Brand\PreCheckURLs"}
    End Class
End Namespace
