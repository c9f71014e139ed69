''' <summary>
''' Jpg viewer whose behaviour comes entirely from the shared image viewer base.
''' </summary>
Public Class File_Jpg
    Inherits ImageViewerBase
End Class
