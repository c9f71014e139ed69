''' <summary>
''' Asks for the Aspose.Words licence file; without one the conversion runs unlicensed.
''' </summary>
Public Class AsposeLicense
    Inherits Aspose.Words.License

    Public Sub New()
        Try
            SetLicense("Aspose.Words.lic")
        Catch ex As Exception
        End Try
    End Sub

End Class
