' Png viewer whose behaviour comes entirely from the shared image viewer base.
Imports DotNetNuke

Public Class File_Png
    Inherits ImageViewerBase
End Class
