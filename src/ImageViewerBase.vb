Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Services.Storage

''' <summary>
''' Shows the picture at DownloadUrl scaled to fit Settings.MaxWidth x MaxHeight, keeping its
''' aspect, linked to the file. The size is read from the stored file.
''' </summary>
Public MustInherit Class ImageViewerBase
    Inherits ViewerBase

    Public Overrides Sub LoadControls()
        Dim width, height As Integer
        Using stream As IO.Stream = StorageProvider.Instance(PortalId).RetrieveFile(RequestedEntry), picture As System.Drawing.Image = System.Drawing.Image.FromStream(stream)
            width = picture.Width
            height = picture.Height
        End Using
        ' One factor for both sides keeps the aspect; a picture that fits is not enlarged.
        Dim scale As Double = Math.Min(1, Math.Min(Settings.MaxWidth / width, Settings.MaxHeight / height))
        Dim link As New HyperLink
        link.NavigateUrl = DownloadUrl
        Dim img As New Image
        img.ImageUrl = DownloadUrl
        img.Width = Unit.Pixel(CInt(Math.Floor(width * scale)))
        img.Height = Unit.Pixel(CInt(Math.Floor(height * scale)))
        img.AlternateText = RequestedEntry.Title
        link.Controls.Add(img)
        Controls.Add(link)
    End Sub

End Class
