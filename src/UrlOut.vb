''' <summary>
''' Maps a link target to a fixed site address by keyword, testing the lowercased input in the order
''' support, feedback, purchase, tutorials, trial and taking the first match; anything else is
''' parsed as a relative or absolute Uri.
''' </summary>
Public Class UrlOut
    'support url's
    Const SUPPORT_URL = "http://vendor.example/main-support/"
    Const FEEDBACK_URL = "http://vendor.example/contact-us/"
    Const PURCHASE_URL = "http://purchase.vendor.example/"
    Const TUTORIALS = "http://vendor.example/file-search-professional/"
    Const TRIAL = "http://vendor.example/trial/"
    Public Const LIC_SERVER = "http://vendor.example/lic_server/license_check.php"
    Public Const UPDATE_SERVER = "http://vendor.example/lic_server/update_check.php"

    Public Shared Function handle_link_out(ByVal uri As String) As Uri
        If uri.ToLower.Contains("support") Then
            Return New Uri(SUPPORT_URL)
        ElseIf uri.ToLower.Contains("feedback") Then
            Return New Uri(FEEDBACK_URL)
        ElseIf uri.ToLower.Contains("purchase") Then
            Return New Uri(PURCHASE_URL)
        ElseIf uri.ToLower.Contains("tutorials") Then
            Return New Uri(TUTORIALS)
        ElseIf uri.ToLower.Contains("trial") Then
            Return New Uri(TRIAL)
        End If
        ' E.g. "support-trial" maps to the support address because support is tested first, while
        ' "about.html" matches nothing and becomes a relative Uri.
        Return New Uri(uri, UriKind.RelativeOrAbsolute)
    End Function

End Class
