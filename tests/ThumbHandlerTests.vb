''' <summary>
''' Requests the thumbnail handler under photos/ directly and checks the JPEGs and preview pages it
''' answers with. ThumbSize fetches an image and reads its width and height from the bytes. The
''' tests compare those sizes against expected scalings, the _Thumbs cache file and concurrent
''' requests. The class shares the collection's one Site, so cache files written here stay in its
''' folder.
''' </summary>
<Collection("site")>
Public Class ThumbHandlerTests
    Private Const Handler As String = "photos/Lorlero.WebControls.ThumbHandler.aspx"
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ' Answers the handler's image as width and height, read from the JPEG's frame header.
    Private Function ThumbSize(ByVal query As String) As Drawing.Size
        Dim response = Site.Client.GetAsync(Handler & "?" & query).Result
        Assert.Equal("image/jpeg", response.Content.Headers.ContentType.MediaType)
        Dim b = response.Content.ReadAsByteArrayAsync().Result
        ' Starts after the 2-byte start marker. Each segment is FF, a marker byte and a big-endian
        ' length that counts itself but not the marker, so the next segment lies 2 + length
        ' further on. The walk stops at a frame marker from C0 to C3.
        Dim i = 2
        Do Until b(i + 1) >= &HC0 And b(i + 1) <= &HC3
            i += 2 + b(i + 2) * 256 + b(i + 3)
        Loop
        ' In the frame header, bytes 5 and 6 hold the height and bytes 7 and 8 the width, both
        ' big-endian.
        Return New Drawing.Size(b(i + 7) * 256 + b(i + 8), b(i + 5) * 256 + b(i + 6))
    End Function

    <Fact>
    Public Sub DefaultThumbnailKeepsAspectAndIsServedFromCache()
        ' d.jpg is taller than wide, so in the default 125 by 125 box the height reaches 125 and
        ' the width scales to 70.
        Assert.Equal(New Drawing.Size(70, 125), ThumbSize("imgURL=d.jpg"))
        Dim cached = Path.Combine(Site.Folder, "photos", "_Thumbs", "d.jpg_w125h125.jpg")
        Assert.True(File.Exists(cached))
        ' After the cached file is replaced by another image, the answer has that image's size
        ' rather than 70 by 125, showing that the cache file is served without being rebuilt.
        File.Copy(Path.Combine(Site.Folder, "photos", "sub", "g.gif"), cached, True)
        Assert.Equal(New Drawing.Size(100, 200), ThumbSize("imgURL=d.jpg"))
    End Sub

    <Fact>
    Public Sub SizedThumbnailIsNotCached()
        ' c.gif is wider than tall, so w=100 caps the width and the height scales to 60.
        Assert.Equal(New Drawing.Size(100, 60), ThumbSize("imgURL=c.gif&w=100&h=100"))
        Assert.False(File.Exists(Path.Combine(Site.Folder, "photos", "_Thumbs", "c.gif_w100h100.jpg")))
        ' Requests at the same time, each on a thread of its own, get each their own image and size.
        Threading.Tasks.Task.WaitAll(Enumerable.Range(0, 12).Select(Function(i) Threading.Tasks.Task.Factory.StartNew(
            Sub() Assert.Equal(If(i Mod 2 = 0, New Drawing.Size(100, 75), New Drawing.Size(169, 300)), ThumbSize(If(i Mod 2 = 0, "imgURL=a.jpg&w=100&h=100", "imgURL=d.jpg&w=300&h=300"))),
            Threading.Tasks.TaskCreationOptions.LongRunning)).ToArray())
    End Sub

    <Fact>
    Public Sub ImageUrlWithParentFolderIsRefused()
        ' The path leaves photos/ and returns to it, naming an existing file, yet the handler must
        ' refuse it.
        Dim response = Site.Client.GetAsync(Handler & "?imgURL=..%2fphotos%2fa.jpg").Result
        Assert.False(response.IsSuccessStatusCode)
        Assert.NotEqual("image/jpeg", response.Content.Headers.ContentType.MediaType)
    End Sub

    <Fact>
    Public Sub PreviewPagesLinkToEachOther()
        Dim normal = Site.GetText(Handler & "?preview=normal&imgURL=a.jpg")
        Assert.Contains("800 x 600 <a href=""?preview=original&imgURL=a.jpg"">Original</a>", normal)
        ' The normal preview shows the picture through the handler itself, scaled by a relative
        ' query to its 800 by 600 size, so a.jpg requested at w=100 gives 100 by 75.
        Assert.Contains("src=""?imgURL=a.jpg&w=800&h=600""", normal)
        Dim original = Site.GetText(Handler & "?preview=original&imgURL=a.jpg")
        Assert.Contains("<a href=""?preview=normal&imgURL=a.jpg"">800 x 600</a> Original", original)
        Assert.Contains("src=""a.jpg""", original)
    End Sub
End Class
