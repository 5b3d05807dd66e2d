Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports System
''' <summary>
''' Renders a paged thumbnail gallery of a server folder as a WebControl. On Load, ProcessRequest
''' reads the page and subfolder that were posted back under ID-prefixed field names and maps that
''' folder. InitHeaderLabel then builds a breadcrumb, InitPicsArray lists subfolders and then images
''' for the current page, and InitFooterLabel builds the paging links. The footer must run after
''' InitPicsArray because it reads TotalImages. Render writes ID-named script functions, the table
''' and the hidden fields that those functions fill and submit, so the loop closes on the next
''' postback. Popup size and language are Shared fields, so setting them on one instance changes
''' them for every gallery in the application.
''' </summary>
Public Class Gallery
    Inherits WebControl

    Private isLicenced As Boolean = False

    Public Const defaultWidth As Integer = 125
    Public Const defaultHeight As Integer = 125
    Public Const defaultPopupWidth As Integer = 800
    Public Const defaultPopupHeight As Integer = 600

    ''' <summary>
    ''' This folder name is one of the names that isSystemDirectory hides from the subfolder
    ''' listing.
    ''' </summary>
    Public Const ThumbnailFolder As String = "_Thumbs"
    Public Const ThumbHandlerURL As String = "Lorlero.WebControls.ThumbHandler.aspx"

    Private _Columns As Integer = 4
    Private _Rows As Integer = 4
    Private _ThumbWidth As Integer = defaultWidth
    Private _ThumbHeight As Integer = defaultHeight
    ''' <summary>
    ''' Shared across all instances; Render opens the popup window 40 pixels wider than this value.
    ''' </summary>
    Public Shared _PopupWidth As Integer = defaultPopupWidth
    ''' <summary>
    ''' Shared across all instances; Render opens the popup window 50 pixels taller than this value.
    ''' </summary>
    Public Shared _PopupHeight As Integer = defaultPopupHeight
    Private _Paging As Boolean = True
    Private _Subdirectories As Boolean = True
    ''' <summary>
    ''' Shared, because the Shared translate function reads it.
    ''' </summary>
    Private Shared _Language As LanguageType = LanguageType.en
    Private pics As ArrayList
    Public Directory As String
    Private Tabelle As New DataList
    Private Header As New Label
    Private Footer As New Label
    ''' <summary>
    ''' One-based page number, taken from the posted field and 1 when none was posted.
    ''' </summary>
    Private CurrentPage As Integer
    Private Pages As Integer = 0
    ''' <summary>
    ''' Folder path relative to the page, taken from the posted field; empty means the page's own
    ''' folder.
    ''' </summary>
    Private Subdir As String = ""
    ''' <summary>
    ''' Number of items per page, Columns * Rows, for example 4 * 4 = 16.
    ''' </summary>
    Private ThumbNumber As Integer
    ''' <summary>
    ''' Counts subfolders and images together across all pages, because both loops in InitPicsArray
    ''' advance the same counter.
    ''' </summary>
    Private TotalImages As Integer


    '------------ Auto-Properties -------------
    Public Enum LanguageType
        de = 1
        en = 2
        fr = 3
        nl = 4
    End Enum

    Public Property Columns() As Integer
        Get
            Return Me._Columns
        End Get
        Set(ByVal value As Integer)
            Me._Columns = value
        End Set
    End Property

    Public Property Rows() As Integer
        Get
            Return Me._Rows
        End Get
        Set(ByVal value As Integer)
            Me._Rows = value
        End Set
    End Property

    Public Property ThumbWidth() As Integer
        Get
            Return Me._ThumbWidth
        End Get
        Set(ByVal value As Integer)
            Me._ThumbWidth = value
        End Set
    End Property

    Public Property ThumbHeight() As Integer
        Get
            Return Me._ThumbHeight
        End Get
        Set(ByVal value As Integer)
            Me._ThumbHeight = value
        End Set
    End Property

    Public Property PopupWidth() As Integer
        Get
            Return Gallery._PopupWidth
        End Get
        Set(ByVal value As Integer)
            Gallery._PopupWidth = value
        End Set
    End Property

    Public Property PopupHeight() As Integer
        Get
            Return Gallery._PopupHeight
        End Get
        Set(ByVal value As Integer)
            Gallery._PopupHeight = value
        End Set
    End Property

    Public Property Paging() As Boolean
        Get
            Return Me._Paging
        End Get
        Set(ByVal value As Boolean)
            Me._Paging = value
        End Set
    End Property

    ''' <summary>
    ''' Compares only the last path segment, so a folder with one of these names is hidden at any
    ''' depth.
    ''' </summary>
    Private Function isSystemDirectory(ByVal path) As Boolean
        Dim dirname = FileIO.FileSystem.GetName(path)
        If (dirname = ThumbnailFolder Or dirname = "_notes" Or dirname = "App_Code" Or dirname = "App_Data") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Property Subdirectories() As Boolean
        Get
            Return Me._Subdirectories
        End Get
        Set(ByVal value As Boolean)
            Me._Subdirectories = value
        End Set
    End Property

    Public Property Language() As LanguageType
        Get
            Return Gallery._Language
        End Get
        Set(ByVal value As LanguageType)
            Gallery._Language = value
        End Set
    End Property
    '------------ /Auto-Properties -------------

    Private Function Request(ByVal param)
        ' Looks the value up through Request.Item under "<ID>_<param>", matching the hidden inputs
        ' written in Render, so several galleries on one page keep separate state. A missing value
        ' returns Nothing, which the callers' <> "" tests treat as empty.
        Return System.Web.HttpContext.Current.Request.Item(Me.ID + "_" & param)
    End Function

    Public Function getJavascriptAnchor(ByVal funcname)
        ' Returns only the opening tag, so every caller must append "</a>". The function name is
        ' prefixed with the control ID to match the script written in Render.
        Return "<a href=""javascript:" + Me.ID + "_" & funcname & ";"">"
    End Function

    Public Sub ProcessRequest()
        If Request("CurrentPage") <> "" Then
            ' CInt throws if the posted value is not numeric.
            Me.CurrentPage = CInt(Request("CurrentPage"))
        Else
            Me.CurrentPage = 1
        End If

        ' Computed here because InitPicsArray and InitFooterLabel both depend on it.
        Me.ThumbNumber = Me.Columns * Me.Rows

        If Request("Subdir") <> "" Then
            Me.Subdir = CStr(Request("Subdir"))
        Else
            Me.Subdir = ""
        End If

        ' Any Subdir containing ".." is rejected before MapPath resolves it.
        If ((Me.Subdir.Contains("..")) = True) Then Throw New Exception("invalid characters in Subdir-Parameter")
        Me.Directory = System.Web.HttpContext.Current.Server.MapPath("./" + Me.Subdir)
    End Sub

    Public Sub InitHeaderLabel()
        ' Example: ID "gal" and Subdir "a/b/" give "gal/a/b", so Path is {gal, a, b}. The links
        ' become "" (the root), "a/" and "a/b/", each opening page 1 of that folder.
        Dim fullPath = Me.ID + "/" + Me.Subdir
        If Right(fullPath, 1) = "/" Then fullPath = Left(fullPath, fullPath.Length - 1)
        Dim Path = Split(fullPath, "/")

        Dim shortPath = ""
        Dim val
        Dim link

        For index = LBound(Path) To UBound(Path)
            val = Path(index)
            If index > LBound(Path) + 1 Then
                shortPath = shortPath & "/" & Path(index)
            End If

            If index = LBound(Path) + 1 Then
                shortPath = Path(index)
            End If

            If shortPath.Length > 0 Then
                link = shortPath & "/"
            Else
                link = shortPath
            End If
            ' The link goes into a JavaScript string inside an HTML attribute, so it is
            ' JS-encoded; the visible segment text is HTML-encoded.
            Path(index) = Me.getJavascriptAnchor("setPage(1,'" & JsStringEncode(CStr(link)) & "')") & System.Web.HttpUtility.HtmlEncode(CStr(val)) & "</a>"
        Next

        Me.Header.Text = "<td colspan='3'>" & Join(Path, " / ") & "</td>"
    End Sub

    Public Function InitPicsArray() As ArrayList
        Dim l As New ArrayList
        Dim directories = FileIO.FileSystem.GetDirectories(Me.Directory, FileIO.SearchOption.SearchTopLevelOnly)
        Dim index = 0
        ' start and ende are one-based item positions, for example page 2 with 16 per page gives
        ' items 17 to 32.
        Dim start = (Me.CurrentPage - 1) * Me.ThumbNumber + 1
        Dim ende = (Me.CurrentPage * Me.ThumbNumber)

        ' Folders are numbered before files, so on paged lists they fill the first positions;
        ' folder entries get a trailing backslash that sets them apart from file paths.
        If (Me._Subdirectories = True) Then
            For Each dirName In directories
                If Not isSystemDirectory(dirName) Then
                    index = index + 1
                    If (Not Me.Paging) Or (index >= start And index <= ende) Then
                        l.Add(dirName + "\")
                    End If
                End If
            Next
        End If

        ' only these image file types are shown in the gallery

        Dim imageTypes(5) As String
        imageTypes(0) = "*.jpg"
        imageTypes(1) = "*.gif"
        imageTypes(2) = "*.bmp"
        imageTypes(3) = "*.tif"
        imageTypes(4) = "*.tiff"
        imageTypes(5) = "*.png"

        Dim files = FileIO.FileSystem.GetFiles(Me.Directory, FileIO.SearchOption.SearchTopLevelOnly, imageTypes)

        For Each fileName In files
            index = index + 1
            If (Me.Paging) Then
                If (index >= start And index <= ende) Then
                    l.Add(fileName)
                End If
            Else
                l.Add(fileName)
            End If
        Next
        ' This total covers every page, not only the entries added to l.
        Me.TotalImages = index

        InitPicsArray = l
    End Function

    Public Sub InitFooterLabel()
        If Me.Paging Then
            ' On the first page, a blank cell takes the place of the back link.
            If Me.CurrentPage = 1 Then
                Me.Footer.Text = "<td width=20%>&nbsp;</td>"
            Else
                Me.Footer.Text = "<td align=center width=20%><font size='1'> " & getJavascriptAnchor("setPage(" + CStr(Me.CurrentPage - 1) + ",'" & JsStringEncode(Me.Subdir) & "')") & "<= " & translate("back") & "</a></font></td>"
            End If

            Dim lastpage, endImg As Integer
            Dim remainingImages = Me.TotalImages
            ' The loop computes the ceiling of TotalImages / ThumbNumber, for example 33 items at
            ' 16 per page give 17, 1, -15, which is 3 pages; an empty folder is forced to 1 page
            ' below.
            lastpage = 0
            While remainingImages > 0
                lastpage = lastpage + 1
                remainingImages = remainingImages - Me.ThumbNumber
            End While
            If (lastpage = 0) Then lastpage = 1

            If (Me.CurrentPage * Me.ThumbNumber > Me.TotalImages) Then endImg = Me.TotalImages Else endImg = Me.CurrentPage * Me.ThumbNumber

            Me.Footer.Text += "<td nowrap><center><font size='1'>" & translate("Page") & " " & Me.CurrentPage & " " & translate("of") & " " & lastpage & "</font></center></td>"

            ' On the last page, a blank cell takes the place of the next link.
            If Me.CurrentPage = lastpage Then
                Me.Footer.Text += "<th width=20%>&nbsp;  </th>"
            Else
                Me.Footer.Text += "<td align=center width=20%><font size='1'> " & getJavascriptAnchor("setPage(" + CStr(Me.CurrentPage + 1) + ",'" & JsStringEncode(Me.Subdir) & "')") & translate("next") & " =></a></font></td>"
            End If
        Else
            Me.Footer.Text = ""
        End If
    End Sub

    Private Sub Gallery_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ProcessRequest()

        ' Einstellungen der DataList erledigen, die die Bilder enthält:
        Me.Tabelle.ItemTemplate = New BildItem(Me)

        ' With horizontal direction, items fill each row left to right, Columns per row.
        Me.Tabelle.RepeatColumns = Me._Columns
        Me.Tabelle.RepeatDirection = RepeatDirection.Horizontal
        Me.Tabelle.HorizontalAlign = HorizontalAlign.Center

        InitHeaderLabel()

        ' This local shadows the pics field; only the local is bound.
        Dim pics = InitPicsArray()

        InitFooterLabel()
        ' DataList befüllen:
        Me.Tabelle.DataSource = pics
        Me.Tabelle.DataBind()
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        writer.Write("<script type='text/javascript'>")
        writer.Write("  function " & Me.ID & "_urlencode(input){")
        writer.Write("  }")
        ' setPage writes the page and folder into the hidden fields in the first form and submits
        ' it, and ProcessRequest reads them back on the next request.
        writer.Write("  function " & Me.ID & "_setPage(i,subdir){")
        writer.Write("      document.forms[0]." & Me.ID & "_CurrentPage.value=i;")
        writer.Write("      document.forms[0]." & Me.ID & "_Subdir.value=subdir;")
        writer.Write("      document.forms[0].submit();")
        writer.Write("  }")
        writer.Write("  function " & Me.ID & "_showImg(img){")
        ' The image path is URI-encoded into the handler's query string, and the window size is
        ' derived from the shared popup dimensions.
        writer.Write("      window.open('" & ThumbHandlerURL & "?preview=normal&imgURL=' + encodeURIComponent(img) ,'Detailansicht','width=" & (Gallery._PopupWidth + 40) & ",height=" & (Gallery._PopupHeight + 50) & ",left=20,top=20,resizeable=yes,scrollbars=yes');")
        writer.Write("  }")
        writer.Write("</script>")

        ' Zusammenbau
        writer.Write("<table border=0><tr>")
        Me.Header.RenderControl(writer)
        writer.Write("</tr><tr><td colspan='3'>")
        Me.Tabelle.RenderControl(writer)
        writer.Write("</td></tr><tr>")
        Me.Footer.RenderControl(writer)
        writer.Write("</tr>")
        writer.Write("</table>")

        ' Hidden-Felder anzeigen
        writer.Write("<input type='hidden' name='" & Me.ID & "_CurrentPage' id='" & Me.ID & "_CurrentPage' value='" & CStr(Me.CurrentPage) & "'>")
        writer.Write("<input type='hidden' name='" & Me.ID & "_Subdir' id='" & Me.ID & "_Subdir' value='" & System.Web.HttpUtility.HtmlAttributeEncode(Me.Subdir) & "'>")
    End Sub

    Friend Shared Function JsStringEncode(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder()
        If value Is Nothing Then Return ""
        For Each c As Char In value
            If (c >= "a"c And c <= "z"c) Or (c >= "A"c And c <= "Z"c) Or (c >= "0"c And c <= "9"c) Or c = "/"c Or c = "."c Or c = "_"c Or c = "-"c Then
                sb.Append(c)
            Else
                sb.Append("\u").Append(Convert.ToInt32(c).ToString("X4"))
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds a fresh Collection on each call, keyed by language name, for the one requested word
    ''' only. English has no entries, so for en the lookup throws and the input comes back
    ''' unchanged. The same fallback applies to unknown words and to languages missing from a case,
    ''' such as nl for "click to close window".
    ''' </summary>
    Public Shared Function translate(ByVal en)
        Dim vocabs As New Collection
        Select Case en
            Case "Page"
                vocabs.Add("Seite", LanguageType.de.ToString())
                vocabs.Add("Page", LanguageType.fr.ToString())
                vocabs.Add("Zijde", LanguageType.nl.ToString())
            Case "of"
                vocabs.Add("von", LanguageType.de.ToString())
                vocabs.Add("de", LanguageType.fr.ToString())
                vocabs.Add("van", LanguageType.nl.ToString())
            Case "back"
                vocabs.Add("zurück", LanguageType.de.ToString())
                vocabs.Add("en arrière", LanguageType.fr.ToString())
                vocabs.Add("achteruit", LanguageType.nl.ToString())
            Case "next"
                vocabs.Add("weiter", LanguageType.de.ToString())
                vocabs.Add("en avant", LanguageType.fr.ToString())
                vocabs.Add("wijdere", LanguageType.nl.ToString())
            Case "Original"
                vocabs.Add("Original", LanguageType.de.ToString())
                vocabs.Add("Original", LanguageType.fr.ToString())
                vocabs.Add("Origineel", LanguageType.nl.ToString())
            Case "click to close window"
                vocabs.Add("Klicken, um Fenster zu schließen", LanguageType.de.ToString())
                vocabs.Add("déclic pour fermer la fenêtre", LanguageType.fr.ToString())
            Case "freeware Version"
                vocabs.Add("kostenlose Version", LanguageType.de.ToString())
        End Select
        Try
            translate = vocabs.Item(Gallery._Language.ToString())
        Catch ex As Exception
            translate = en
        End Try

    End Function
End Class
