Imports Xunit

Public Class UrlOutTests
    ' The link names of MainWindow's footer and of the licence window.
    <Theory>
    <InlineData("tutorials", "http://vendor.example/file-search-professional/")>
    <InlineData("support", "http://vendor.example/main-support/")>
    <InlineData("feedback", "http://vendor.example/contact-us/")>
    <InlineData("purchase", "http://purchase.vendor.example/")>
    <InlineData("trial", "http://vendor.example/trial/")>
    Public Sub EachLinkName_GoesToItsAddress(name As String, address As String)
        ' The name goes through a relative Uri and back to a string, so handle_link_out gets it as
        ' a bare name. The result is compared as a Uri, so Uri equality rules apply.
        Assert.Equal(New Uri(address), UrlOut.handle_link_out(New Uri(name, UriKind.Relative).ToString))
    End Sub
End Class
