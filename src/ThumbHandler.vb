Imports System.Web
Imports System.Web.UI
Imports System.IO
Imports System.Drawing

''' <summary>
''' Serves image thumbnails and small HTML preview pages for a gallery, picking the behaviour from
''' the "preview" query parameter. ProcessRequest maps the imgURL parameter to a physical directory
''' and file name and stores them in fields. GetThumb and PrepareThumbnailFolder then read those
''' fields, so ProcessRequest must set them before either runs. Default-size thumbnails are cached
''' as JPEG-named files in a "_Thumbs" subfolder beside the source image. Either preview mode writes
''' a page that links to the other mode and embeds an image whose URL points back at this handler or
''' at the original file.
''' </summary>
Public Class ThumbHandler
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Subfolder name, relative to the image's own directory, used both for the cache lookup and
    ''' for cache writes.
    ''' </summary>
    Dim ThumbnailFolder = "_Thumbs"
    Private imageDirectory As String
    Private imageFile As String
    Private imageHeight As Integer
    Private imageWidth As Integer

    ''' <summary>
    ''' Ensures the cache folder exists, then deletes every file whose name starts with the image's
    ''' file name, so older cached sizes are removed before a new one is saved.
    ''' </summary>
    Private Sub PrepareThumbnailFolder()

        If Not FileIO.FileSystem.DirectoryExists(imageDirectory + IO.Path.DirectorySeparatorChar & ThumbnailFolder) Then
            FileIO.FileSystem.CreateDirectory(imageDirectory + IO.Path.DirectorySeparatorChar & ThumbnailFolder)
        End If

        For Each File As String In FileIO.FileSystem.GetFiles(imageDirectory + IO.Path.DirectorySeparatorChar & ThumbnailFolder, FileIO.SearchOption.SearchTopLevelOnly, New String() {imageFile + "*"})
            FileIO.FileSystem.DeleteFile(File)
        Next


    End Sub

    ''' <summary>
    ''' Returns a cached thumbnail if one exists for this exact size, otherwise scales the source
    ''' image; returns Nothing when the source file is missing.
    ''' </summary>
    Private Function GetThumb(ByVal imageWidth As Integer, ByVal imageHeight As Integer, ByVal caching As Boolean) As Image
        Dim ThumbNailImageFile As String = imageFile & "_w" & imageWidth & "h" & imageHeight & ".jpg"

        ' The cache file name encodes the size, e.g. photo.png at 200x150 becomes
        ' photo.png_w200h150.jpg.
        If FileIO.FileSystem.FileExists(imageDirectory + IO.Path.DirectorySeparatorChar & ThumbnailFolder & IO.Path.DirectorySeparatorChar & ThumbNailImageFile) Then
            Return Image.FromFile(imageDirectory + IO.Path.DirectorySeparatorChar & ThumbnailFolder & IO.Path.DirectorySeparatorChar & ThumbNailImageFile)
        End If

        Dim img As Image
        Dim thumb As Image

        If FileIO.FileSystem.FileExists(imageDirectory + IO.Path.DirectorySeparatorChar + imageFile) Then
            img = Image.FromFile(imageDirectory + IO.Path.DirectorySeparatorChar + imageFile)
        Else
            Return Nothing
        End If

        Dim myCallback As New Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
        ' Fits the image inside the box while keeping its aspect ratio: 800x600 into 200x200 gives
        ' scale 0.25 and a 200x150 thumbnail; 600x800 gives 200/600, height 266.7 exceeds 200, so
        ' scale becomes 0.25 and the result is 150x200.
        Dim scale As Double = imageWidth / img.Width
        If (img.Height * scale > imageHeight) Then
            scale = imageHeight / img.Height
        End If
        ' GetThumbnailImage requires an abort delegate; ThumbnailCallback returns False, which
        ' means do not abort.
        thumb = img.GetThumbnailImage(CInt(img.Width * scale), CInt(img.Height * scale), myCallback, IntPtr.Zero)
        img.Dispose()

        If caching Then
            PrepareThumbnailFolder()

            thumb.Save(imageDirectory + IO.Path.DirectorySeparatorChar & ThumbnailFolder & IO.Path.DirectorySeparatorChar & ThumbNailImageFile)
        End If

        Return thumb
    End Function

    ''' <summary>
    ''' Writes either JPEG bytes or an HTML page to the response; an unrecognised preview value
    ''' writes nothing.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim request As HttpRequest = context.Request

        Dim response As HttpResponse = context.Response

        Dim imgURL As String = "./" & request("imgURL")

        If imgURL.Contains("..") Then
            Throw New Exception("inproper use of imgURL- Request Parameter")
        End If

        imageDirectory = System.IO.Path.GetDirectoryName(context.Server.MapPath(imgURL))
        imageFile = System.IO.Path.GetFileName(context.Server.MapPath(imgURL))

        Dim PreviewMode As String = request("preview")

        If PreviewMode = "" Then
            Dim caching As Boolean = True
            ' Default sizes keep caching on. An explicit w or h turns it off, because both
            ' statements after the colon belong to the Else clause. A non-numeric value makes CInt
            ' throw.
            If request("w") = "" Then imageWidth = Gallery.defaultWidth Else imageWidth = CInt(request("w")) : caching = False
            If request("h") = "" Then imageHeight = Gallery.defaultHeight Else imageHeight = CInt(request("h")) : caching = False

            response.ContentType = "image/jpeg"
            response.Expires = 3600

            ' Using disposes the thumbnail, including one loaded from the cache, which releases
            ' the file that Image.FromFile holds open.
            Using thumb = GetThumb(imageWidth, imageHeight, caching)
                If thumb Is Nothing Then Throw New HttpException(404, "image not found")
                thumb.Save(response.OutputStream, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
        ElseIf PreviewMode = "normal" Then

            '' NORMAL Mode

            response.Write("<html><head><title>" & System.Web.HttpContext.Current.Server.HtmlEncode(request("imgURL")) & "</title></head>")

            response.Write("<body>" & Gallery._PopupWidth & " x " & Gallery._PopupHeight & " <a href=""?preview=original&imgURL=" & System.Web.HttpContext.Current.Server.UrlEncode(request("imgURL")) & """>" & Gallery.translate("Original") & "</a>")

            ' The img source calls this handler again without a preview value, so the browser
            ' receives a non-cached thumbnail at popup size.
            response.Write("<br><img " & ClickToCloseAttr() & " src=""?imgURL=" & System.Web.HttpContext.Current.Server.UrlEncode(request("imgURL")) & "&w=" & Gallery._PopupWidth & "&h=" & Gallery._PopupHeight & """>")

            response.Write("<br>" & LicenceInfo())

            response.Write("</body></html>")

        ElseIf PreviewMode = "original" Then

            ''ORIGINAL Mode

            response.Write("<html><head><title>" & System.Web.HttpContext.Current.Server.HtmlEncode(request("imgURL")) & "</title></head>")

            response.Write("<body><a href=""?preview=normal&imgURL=" & System.Web.HttpContext.Current.Server.UrlEncode(request("imgUrl")) & """>" & Gallery._PopupWidth & " x " & Gallery._PopupHeight & "</a> " & Gallery.translate("Original"))
            ' Original mode points the image at the requested path itself, so the full-size file
            ' is served directly rather than by this handler.
            response.Write("<br><img " & ClickToCloseAttr() & " src=""" & System.Web.HttpContext.Current.Server.HtmlEncode(request("imgURL")) & """>")

            response.Write("<br>" & LicenceInfo())

            response.Write("</body></html>")

        End If


    End Sub

    Private Function LicenceInfo()
        Return "<font size=""1""><a href=""http://gallery-software.example/WebControls/"">Lorlero Gallery</a> - " & Gallery.translate("freeware Version") & "</font>"
    End Function

    Private Function ClickToCloseAttr()
        Return " title=""" & Gallery.translate("click to close window") & """ alt=""" & Gallery.translate("click to close window") & """ onclick=""javascript:window.close();"" "
    End Function
   
    ''' <summary>
    ''' Returns False because each request overwrites the instance fields, so one instance must not
    ''' serve several requests.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Function ThumbnailCallback() As Boolean
        Return False
    End Function

End Class
