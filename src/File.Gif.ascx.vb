' Gif viewer whose behaviour comes entirely from the shared image viewer base.
Imports DotNetNuke

Public Class File_Gif
    Inherits ImageViewerBase
End Class
