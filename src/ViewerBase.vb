' Subclasses supply LoadControls to build the entry's markup. CreateChildControls decides whether
' to call it, and Render decides whether to emit a fresh rendering or a cached string.
' RequestedEntry must be set first, because the access checks, EntryId, CacheKey and the URLs all
' read it. A user who may not view an entry with a positive id gets no controls and no output. On
' a cache hit, LoadControls is skipped and the stored HTML is written as is.
Imports System
Imports DotNetNuke.Common.Globals


''' <summary>
''' Base class for viewers. It loads and renders the entry once, then serves the HTML from cache,
''' keyed by module, entry and culture, for CacheTime seconds.
''' </summary>
Public MustInherit Class ViewerBase
    Inherits Welnovel.DNN.Modules.DMX.UI.ModuleBase

    Public MustOverride Sub LoadControls()

    Private _RequestedEntry As Entities.Entries.EntryInfo
    Private _cacheTime As Int32
    Private _cachedOutput As String = ""
    ''' <summary>
    ''' -1 means not yet read. The id is taken from RequestedEntry on first use and kept.
    ''' </summary>
    Private _entryId As Int32 = -1


    Friend _cacheKey As String = ""
    Private _cacheFilename As String = ""
    Private _modSettings As Common.ModuleSettings
    Private _usingAjax As Boolean = False
    Private _baseEntryUrl As String = ""
    Private _cacheable As Boolean = True
    Private _downloadUrl As String = ""
    Private _linkUrl As String = ""
    Private _addDMXCss As Boolean = False

    Public Property RequestedEntry() As Entities.Entries.EntryInfo
        Get
            Return _RequestedEntry
        End Get
        Set(ByVal Value As Entities.Entries.EntryInfo)
            _RequestedEntry = Value
        End Set
    End Property

    Public Property CacheTime() As Integer
        Get
            Return _cacheTime
        End Get
        Set(ByVal Value As Integer)
            _cacheTime = Value
        End Set
    End Property

    Public ReadOnly Property EntryId() As Integer
        Get
            If _entryId < 0 Then
                _entryId = RequestedEntry.EntryId
            End If
            Return _entryId
        End Get
    End Property
    Public Property Settings() As Common.ModuleSettings
        Get
            If _modSettings Is Nothing Then
                _modSettings = Common.ModuleSettings.GetModuleSettings(PortalId, ModuleId)
            End If
            Return _modSettings
        End Get
        Set(ByVal value As Common.ModuleSettings)
            _modSettings = value
        End Set
    End Property
    Public Property UsingAjax() As Boolean
        Get
            Return _usingAjax
        End Get
        Set(ByVal value As Boolean)
            _usingAjax = value
        End Set
    End Property
    Public ReadOnly Property BaseEntryUrl() As String
        Get
            Return _baseEntryUrl
        End Get
    End Property
    Public Overridable Property Cacheable() As Boolean
        Get
            Return _cacheable
        End Get
        Set(ByVal value As Boolean)
            _cacheable = value
        End Set
    End Property

    Public Overridable Property DownloadUrl() As String
        Get
            If _downloadUrl = "" Then
                ' Built once, for example "...Download?PortalId=0&EntryId=42". Setting "" makes
                ' the next read rebuild it.
                _downloadUrl = ResolveUrl("~/DesktopModules/Welnovel/DMX/API/Entries/Download") & "?PortalId=" & PortalId.ToString & "&EntryId=" & EntryId.ToString
            End If
            Return _downloadUrl
        End Get
        Set(ByVal value As String)
            _downloadUrl = value
        End Set
    End Property
    Public Property LinkUrl() As String
        Get
            If _linkUrl = "" Then
                _linkUrl = NavigateURL(TabId, "", "EntryId=" & EntryId.ToString)
            End If
            Return _linkUrl
        End Get
        Set(ByVal value As String)
            _linkUrl = value
        End Set
    End Property

    Public Sub CreateChildControls()
        ' The empty branch leaves the control without children when the user may not view the
        ' entry and is not a superuser.
        If (RequestedEntry.EntryId > 0 And Not (RequestedEntry.CanView(UserId) Or UserInfo.IsSuperUser)) Then

        Else
            If UsingAjax Then
                ' The {0} is left for an entry id to be formatted in, in this form and in the
                ' NavigateURL form below.
                _baseEntryUrl = "JavaScript:DetailsCallBack.Callback('ent{0}');"
            Else
                _baseEntryUrl = NavigateURL(TabId, "", "EntryId={0}")
            End If
            ' The cache is consulted only when caching is on, a module configuration is present
            ' and the user cannot edit the entry. Anyone else always gets a fresh LoadControls.
            If (Cacheable And CacheTime <> 0 And Not RequestedEntry.CanEdit(UserId)) And (Not ModuleConfiguration Is Nothing) Then

                Try
                    _cachedOutput = Convert.ToString(DotNetNuke.Common.Utilities.DataCache.GetCache(CacheKey))
                Catch ex As Exception
                End Try
                ' An empty string from the cache, or a failed read, counts as a miss and leads to
                ' a fresh build.
                If (_cachedOutput = "") Then
                    Licensing.LicenseController.CheckLicense()
                    LoadControls()
                End If
            Else
                LoadControls()
            End If
        End If

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If _addDMXCss Then
            UI.Utilities.AddModuleCss(Page)
        End If
    End Sub
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        ' Same access rule as CreateChildControls, so a denied user gets nothing written.
        If RequestedEntry.EntryId <= 0 OrElse (RequestedEntry.CanView(UserId) Or UserInfo.IsSuperUser) Then
            If (Cacheable And CacheTime <> 0) Then

                If (_cachedOutput = "") Then
                    Dim sw As System.IO.StringWriter = New System.IO.StringWriter
                    ' Rendering into a StringWriter captures the HTML so it can be stored and then
                    ' written once.
                    MyBase.Render(New System.Web.UI.HtmlTextWriter(sw))
                    _cachedOutput = sw.ToString
                End If
                If (_cachedOutput <> "") Then
                    ' The entry is stored again on every render, hits included, so its expiry
                    ' moves to CacheTime seconds from now each time it is served.
                    DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey, _cachedOutput, System.DateTime.Now.AddSeconds(CacheTime))
                    output.Write(_cachedOutput)
                Else
                    ' An empty rendering is not cached.
                    MyBase.Render(output)
                End If
            Else
                MyBase.Render(output)
            End If
        End If

    End Sub

    Public Overridable Function CacheKey() As String
        ' Example key: "EntryView:7:42:en-US" for module 7. The module keeps its settings apart and
        ' the culture gives each language its own copy. The key has no user in it, so users share
        ' one cached copy.
        If _cacheKey = "" Then
            _cacheKey = "EntryView:"
            _cacheKey &= ModuleId.ToString & ":"
            _cacheKey &= EntryId.ToString & ":"
            ' The culture is read on the first call only. Later calls return the stored key.
            _cacheKey &= System.Threading.Thread.CurrentThread.CurrentCulture.ToString
        End If
        Return _cacheKey
    End Function

    Public Function IconHtml(ByVal icon As String) As String
        ' Only a slash after the first character counts as a path, for example "icons/a.png",
        ' which gets ApplicationPath and a slash in front. A leading "/" goes to the CSS branch.
        If icon.IndexOf("/") > 0 Then
            Try
                Return String.Format("<img src=""{0}/{1}"" border=""0"" />", ApplicationPath, icon)
            Catch ex As Exception
                Return ex.Message()
            End Try
        Else
            ' This flag tells PreRender to add the module CSS, so IconHtml must be called before
            ' PreRender. For example, "PDF" gives the class "dmxicon-16-pdf".
            _addDMXCss = True
            Return String.Format("<div class=""dmxicon-16-{0}"" />", icon.ToLower)
        End If
    End Function

End Class
