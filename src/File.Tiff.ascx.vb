''' <summary>
''' Tiff viewer whose behaviour comes entirely from the shared image viewer base.
''' </summary>
Public Class File_Tiff
    Inherits ImageViewerBase
End Class
