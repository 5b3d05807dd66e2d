''' <summary>
''' Checks the gallery page served under photos/ by reading its HTML: folder links, thumbnail tags,
''' breadcrumb, page footer, and how attributes change them. All tests share one running Site and
''' its folder, so files they add (a subfolder, a root page, a copied image) stay there for later
''' tests. Pages with other attributes are written by Site.WritePage as copies of
''' photos/Default.aspx and then fetched. Paging and folder changes are driven by posting the
''' gallery's hidden fields through Site.PostPage.
''' </summary>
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
        ' Default.aspx has a Columns=2 Rows=2 grid, so a page holds 4 cells. The sub folder takes
        ' one, so page 1 shows 3 of the 5 single-letter images and the footer reads Page 1 of 2.
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(html, "<img border=0 src='Lorlero\.WebControls\.ThumbHandler\.aspx\?imgURL=\w\.(jpg|png|gif)'>").Count)
        Assert.Contains("<a href=""javascript:Gallery1_setPage(1,'');"">Gallery1</a>", html)
        Assert.Contains("Page 1 of 2", html)
        Site.WritePage("photos/Wide.aspx", "ThumbWidth=""200""")
        Assert.Contains("<td width='200'", Site.GetText("photos/Wide.aspx"))
        ' The default page still uses 125 after Wide.aspx was written, so the width comes from
        ' each page's own attribute.
        Assert.Contains("<td width='125'", Site.GetText("photos/"))
    End Sub

    Private Shared Function Images(ByVal html As String) As String()
        ' Captures each imgURL value up to its closing quote and keeps %-escapes such as
        ' sub%2ff.jpg, so subfolder images compare by their encoded name.
        Return Text.RegularExpressions.Regex.Matches(html, "imgURL=([\w%]+\.\w+)'").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub SecondPageHasBackLinkAndNoNextLinkAndPagingOffListsAll()
        Dim first = Images(Site.GetText("photos/"))
        Dim second = Site.PostPage("photos/", 2, "").Content.ReadAsStringAsync().Result
        Assert.Equal(2, Images(second).Length)
        ' 6 entries (1 folder and 5 images) at 4 per page leave 2 images for page 2. A union of 5
        ' shows that the two pages share no image.
        Assert.Equal(5, first.Union(Images(second)).Count())
        Assert.Contains("Gallery1_setPage(1,'');""><= back</a>", second)
        Assert.Contains("Page 2 of 2", second)
        ' This checks the whole HTML, so no next link text may appear anywhere on the last page.
        Assert.DoesNotContain("next", second)
        Site.WritePage("photos/All.aspx", "Paging=""false""")
        Dim all = Site.GetText("photos/All.aspx")
        Assert.Equal(5, Images(all).Length)
        Assert.DoesNotContain("Page 1 of", all)
        ' This page is written by hand because WritePage keeps the 2 by 2 grid. At the site root,
        ' with a 1 by 1 grid and paging off, every entry still appears, including both the photos/
        ' and bin/ folders.
        File.WriteAllText(Path.Combine(Site.Folder, "All.aspx"), File.ReadAllText(Path.Combine(Site.Folder, "photos", "Default.aspx")).Replace("Columns=""2"" Rows=""2""", "Columns=""1"" Rows=""1"" Paging=""false"""))
        all = Site.GetText("All.aspx")
        Assert.Contains("setPage(1,'photos/')", all)
        Assert.Contains("setPage(1,'bin/')", all)
    End Sub

    <Fact>
    Public Sub SubdirListsThatFolderAndRefusesParentFolder()
        Directory.CreateDirectory(Path.Combine(Site.Folder, "photos", "sub", "Tom & Jerry's"))
        Dim html = Site.PostPage("photos/", 1, "sub/").Content.ReadAsStringAsync().Result
        Assert.Contains("setPage(1,'sub/Tom\u0020\u0026\u0020Jerry\u0027s/');"">Tom &amp; Jerry&#39;s</a>", html)
        Assert.Contains("name='Gallery1_Subdir' id='Gallery1_Subdir' value='sub/'", html)
        Assert.Equal({"sub%2ff.jpg", "sub%2fg.gif"}, Images(html).OrderBy(Function(n) n))
        Assert.Contains("Gallery1_setPage(1,'');"">Gallery1</a> / <a href=""javascript:Gallery1_setPage(1,'sub/');"">sub</a>", html)
        ' sub/../../ resolves above photos/, so the post must fail and list no images.
        Dim refused = Site.PostPage("photos/", 1, "sub/../../")
        Assert.False(refused.IsSuccessStatusCode)
        Assert.Empty(Images(refused.Content.ReadAsStringAsync().Result))
    End Sub

    <Fact>
    Public Sub LanguageTranslatesFooterAndPopupAndKeepsEnglishWithoutTranslation()
        Try
            Site.WritePage("photos/De.aspx", "Language=""de""")
            Assert.Contains("Seite 1 von 2", Site.GetText("photos/De.aspx"))
            ' The handler popup is a separate request yet answers in German, so the Language
            ' chosen by the last rendered page carries over to later requests.
            Assert.Contains("Klicken, um Fenster zu schließen", Site.GetText("photos/Lorlero.WebControls.ThumbHandler.aspx?preview=normal&imgURL=a.jpg"))
            Site.WritePage("photos/Nl.aspx", "Language=""nl""")
            Assert.Contains("wijdere =>", Site.GetText("photos/Nl.aspx"))
            Dim popup = Site.GetText("photos/Lorlero.WebControls.ThumbHandler.aspx?preview=original&imgURL=a.jpg")
            Assert.Contains("</a> Origineel", popup)
            ' The nl translation lacks this phrase, so the English text is kept.
            Assert.Contains("title=""click to close window""", popup)
        Finally
            ' Rendering an English page resets the carried-over language for the other tests
            ' sharing the site, even when an assertion above fails.
            Site.WritePage("photos/En.aspx", "Language=""en""")
            Site.GetText("photos/En.aspx")
        End Try
    End Sub

    <Fact>
    Public Sub PageAtSiteRootLinksItemsByTheirNames()
        File.Copy(Path.Combine(Site.Folder, "photos", "a.jpg"), Path.Combine(Site.Folder, "a.jpg"), True)
        Site.WritePage("Root.aspx", "")
        Dim html = Site.GetText("Root.aspx")
        Assert.Contains("Gallery1_setPage(1,'photos/');"">photos</a>", html)
        ' At the site root the image path is the bare file name, with no folder prefix.
        Assert.Contains("Gallery1_showImg('a.jpg');", html)
        Assert.Contains("src='Lorlero.WebControls.ThumbHandler.aspx?imgURL=a.jpg'", html)
    End Sub
End Class
