<Collection("site")>
Public Class GalleryTests
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub GalleryPageListsFolderImagesHeaderAndPages()
        Dim html = Site.GetText("photos/")
        Assert.Contains("Gallery1_setPage(1,'sub/');"">sub</a>", html)
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(html, "<img border=0 src='Lorlero\.WebControls\.ThumbHandler\.aspx\?imgURL=\w\.(jpg|png|gif)'>").Count)
        Assert.Contains("<a href=""javascript:Gallery1_setPage(1,'');"">Gallery1</a>", html)
        Assert.Contains("Page 1 of 2", html)
    End Sub

    <Fact>
    Public Sub PageAtSiteRootLinksItemsByTheirNames()
        File.Copy(Path.Combine(Site.Folder, "photos", "a.jpg"), Path.Combine(Site.Folder, "a.jpg"), True)
        Site.WritePage("Root.aspx", "")
        Dim html = Site.GetText("Root.aspx")
        Assert.Contains("Gallery1_setPage(1,'photos/');"">photos</a>", html)
        Assert.Contains("Gallery1_showImg('a.jpg');", html)
        Assert.Contains("src='Lorlero.WebControls.ThumbHandler.aspx?imgURL=a.jpg'", html)
    End Sub
End Class
