Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System
Public Class BildItem
    Implements ITemplate

    Private Gallery As Gallery

    Public Sub InstantiateIn(ByVal container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
        ' Instantiieren Sie eine Label.
        Dim bildInhalt As New Label

        ' Binden Sie das DataBinding-Ereignis an den 
        ' BindLabelColumn-Ereignishandler.
        AddHandler bildInhalt.DataBinding, AddressOf Me.BindLabelColumn

        ' Fügen Sie die Label zur Controls-Auflistung
        ' des Containers hinzu.
        container.Controls.Add(bildInhalt)
    End Sub

    Public Sub BindLabelColumn(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Hier wollen wir nur die Zellen-Inhalte erstellen
        ' Priveligiert wird in der Reihenfolge:
        '   1. Unterverzeichnisse
        '   2. Bilder 

        ' Dazu noch werden Links eingefügt um die Verknüfung verschiedener Galerien zu ermöglichen.

        Dim Bildinhalt As Label

        ' Container.DataItem. Das DataItem-Objekt bestimmen, das verwendet wird,
        ' um den Container zu füllen.
        Dim container As DataListItem

        Dim ThumbnailSource, Anchorcode As String

        ' Den Verweis auf den Objekt-Label gewinnen.
        Bildinhalt = CType(sender, Label)

        ' Das Container-Objekt gewinnen, das auf das
        ' Bildinhalt-Objekt verweist, das gebunden 
        ' wird.
        container = CType(Bildinhalt.NamingContainer, DataListItem)

        ' Holen Sie sich den Dateinamen aus dem DataItem.
        Dim filename = DataBinder.GetDataItem(container).ToString

        ' Klassifizieren des Dateityps:

        ThumbnailSource = Right(filename, (filename.Length - System.Web.HttpContext.Current.Server.MapPath(".").TrimEnd(IO.Path.DirectorySeparatorChar).Length - 1))
        ThumbnailSource = Replace(ThumbnailSource, "\", "/")

        If Right(filename, 1) = "\" Then
            ' Unterverzeichnis

            Anchorcode = Right(filename, (filename.Length - FileIO.FileSystem.GetParentPath(filename).Length)) 'passender Anchorcode
            Anchorcode = Replace(Anchorcode, "\", "").TrimStart(IO.Path.DirectorySeparatorChar)
            Anchorcode = Me.Gallery.getJavascriptAnchor("setPage(1,'" + Gallery.JsStringEncode(ThumbnailSource) + "')") & System.Web.HttpUtility.HtmlEncode(Anchorcode) & "</a>"

            ' Zellen-Inhalt auf den AnchorCode setzen
            Bildinhalt.Text = "<table border=1 cellpadding=0><tr height='" & CStr(Me.Gallery.ThumbHeight) + "'><td width='" & CStr(Me.Gallery.ThumbWidth) + "' align=center valign=middle>" + Anchorcode + "</td></tr></table>"
        Else
            ' Bilddatei

            Anchorcode = Me.Gallery.getJavascriptAnchor("showImg('" + Gallery.JsStringEncode(ThumbnailSource) + "')") & "<img border=0 src='" & Gallery.ThumbHandlerURL & "?imgURL=" & System.Web.HttpContext.Current.Server.UrlEncode(ThumbnailSource) & "'></a>"
            Bildinhalt.Text = "<table width=100% height=100% border=0 cellpadding=0><tr><td align=center valign=middle>" + Anchorcode + "</td></tr></table>"
        End If
    End Sub

    Public Sub New(ByRef g As Gallery)
        Me.Gallery = g
    End Sub
End Class
