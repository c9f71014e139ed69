''' <summary>
''' Fallback viewer for entry types without their own viewer file; it builds no content and
''' Cacheable always reads False.
''' </summary>
Public Class File_Unknown
    Inherits ViewerBase
    Public Overrides Property Cacheable() As Boolean
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Cacheable = Value
        End Set
    End Property

    Public Overrides Sub LoadControls()
    End Sub
End Class
