' Header viewer rendered above each entry's details; it is never cacheable, and its only work is
' pointing LocalResourceFile at its own resources.
Imports DotNetNuke.Common.Utilities.XmlUtils
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Common
Imports System.Drawing.Drawing2D
Imports System
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Services.Navigation
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Host
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Entities.Settings

Public Class Header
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
        ' Builds TemplateSourceDirectory/LocalResourceDirectory/Header with no extension, the same
        ' shape the host control uses for detail viewers, so the header's localized strings come
        ' from a Header resource file.
        LocalResourceFile = TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory & "/" & "Header"
    End Sub
End Class
