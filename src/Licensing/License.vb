' Holds the host-wide license for this module as a settings table: the constructor loads six
' stored values and Revalidate derives every status flag from them. Validity starts from a
' signature check of Key against Signature. It is then cleared by expiry or by too many portals,
' and forced true for local requests to localhost. GetLicense keeps one shared instance in the DNN
' data cache, and UpdateSettings persists it and re-caches it. Flags change only inside
' Revalidate, so code that edits fields must call it before reading IsValid or the status.
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports System.Web.Caching
Imports DotNetNuke.Services.Localization
Imports System.Web
Namespace Licensing
  Public Class License
    Inherits DMXSettingsTable
    Private _email As String = ""
    Private _invoice As String = ""
    ''' <summary>
    ''' Until stored settings replace them, the expiry and service dates default to 30 days ahead,
    ''' as UTC text in "u" format.
    ''' </summary>
    Private _expires As String = Now.AddDays(30).ToUniversalTime().ToString("u")
    Private _serviceUntil As String = Now.AddDays(30).ToUniversalTime().ToString("u")
    Private _maxPortals As Integer = 50
    Private _metaBasePath As String = ""

    Private _signature As String = ""
    Private _isValid As Boolean = False
    Private _expired As Boolean = False
    Private _isLocalHost As Boolean = False
    Private _portalsExceeded As Boolean = False
    Private _temporaryLicense As Boolean = False
    Private _activated As Boolean = False
    Private _statusMessage As String = ""
    Private _serviceExceeded As Boolean = False
    Private _product As String = "DMXDOCVIEW"

    ''' <summary>
    ''' Build reference date that ServiceUntil is compared against in Revalidate.
    ''' </summary>
    Private _assemblyDate As Date = DateSerial(2017, 2, 13)

    Public Sub New()
      MyBase.New(-1)
      ' All stored values are read before Revalidate runs, because it computes every flag from
      ' them.
      MyBase.GetSetting("Email", Email)
      MyBase.GetSetting("Invoice", Invoice)
      MyBase.GetSetting("Expires", Expires)
      MyBase.GetSetting("ServiceUntil", ServiceUntil)
      MyBase.GetSetting("MaxPortals", MaxPortals)
      MyBase.GetSetting("Signature", Signature)
      Revalidate()

      Try
        ' Without a current request, HttpContext.Current is Nothing and the exception is
        ' swallowed, leaving the path empty.
        _metaBasePath = HttpContext.Current.Request.Params("APPL_MD_PATH")
      Catch ex As Exception

      End Try
    End Sub

    Public Overrides ReadOnly Property SettingPrefix As String
      Get
        Return "DocViewLicense"
      End Get
    End Property

    Public Overrides ReadOnly Property ManagedKeys As String()
      Get
        ' These names match the keys read in the constructor and written in UpdateSettings.
        Return {"Email", "Invoice", "Expires", "ServiceUntil", "MaxPortals", "Signature"}

      End Get
    End Property

    Private Shared Function CacheKey() As String
      Return "DMXDocViewLicense"
    End Function

    Public Shared Function GetLicense() As License
      ' This uses the same key string as LicenseController.CacheKey. On a cache miss, a fresh
      ' license is built and stored, so callers share one instance until the cache drops it.
      Dim cookieLicense As License = CType(DotNetNuke.Common.Utilities.DataCache.GetCache(CacheKey()), License)
      If cookieLicense Is Nothing Then
        cookieLicense = New License
        DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey(), cookieLicense)
      End If
      Return cookieLicense
    End Function


    Public Overrides Sub UpdateSettings()
      MyBase.SetSetting("Email", Email)
      MyBase.SetSetting("Invoice", Invoice)
      MyBase.SetSetting("Expires", Expires)
      MyBase.SetSetting("ServiceUntil", ServiceUntil)
      MyBase.SetSetting("MaxPortals", MaxPortals.ToString)
      MyBase.SetSetting("Signature", Signature)
      MyBase.SaveSettings()
      ' The instance is re-cached so that GetLicense returns these updated values.
      DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey(), Me)
    End Sub

    Public Overrides Function ToString() As String
      ' Unlike Key, this includes the metabase path, and it is the text that ToEncryptedString
      ' encrypts.
      Return "[" & Email & "][" & Invoice & "][" & InstallationIdentification() & "][" & Expires & "][" & ServiceUntil & "][" & MaxPortals.ToString & "][" & MetabasePath() & "][" & _product & "]"
    End Function

    Public Function Key() As String
      ' This is the exact text the signature is verified against. Changing the field order or the
      ' bracket layout makes every existing signature fail.
      Return "[" & Email & "][" & Invoice & "][" & InstallationIdentification() & "][" & Expires & "][" & ServiceUntil & "][" & MaxPortals.ToString & "][" & _product & "]"
    End Function

    Public Function ToEncryptedString() As String
      Return LicenseController.Encrypt(ToString())
    End Function

    ''' <summary>
    ''' Returns an HTML fragment. The detail lines appear only while the license is valid.
    ''' </summary>
    Public Function Status() As String
      Dim str As String = ""

      str &= "Status: " & StatusMessage & "<br />"
      str &= "Account: " & Email & "<br />"
      str &= "Invoice: " & Invoice & "<br />"
      str &= "Activated: " & IIf(IsValid, "Yes", "No") & "<br />"
      If IsValid Then
        str &= "Is Trial License: " & IIf(Invoice = "TRIAL", "Yes", "No") & "<br />"
        str &= "Expired: " & IIf(Expired, "Yes", "No") & "<br />"
        str &= "Expires: " & ExpiresDate.ToString("D") & "<br />"
        str &= "Service Until: " & ServiceUntilDate.ToString("D") & "<br />"
        str &= "Max Portals: " & MaxPortals & "<br />"
      End If

      Return str

    End Function

    Public Function ActivationString() As String
      ' Uses the same bracketed order that ParseKeyIntoLicense reads: expiry, service date, portal
      ' count, signature.
      Return "[" & Expires & "][" & ServiceUntil & "][" & MaxPortals.ToString & "][" & Signature & "]"
    End Function


    Public Sub Revalidate()
      _activated = LicenseController.VerifySignature(Key, Signature)
      _isValid = _activated
      ' An expiry year of 2000 or earlier is treated as no expiry at all.
      If ExpiresDate.Year > 2000 And ExpiresDate < Now Then
        _expired = True
        _isValid = False
      End If
      ' A MaxPortals of 0 or less means no portal limit is enforced.
      If MaxPortals > 0 AndAlso Data.DataProvider.Instance().NumberOfDMXPortals > MaxPortals Then
        _portalsExceeded = True
        _isValid = False
      End If

      ' Only an expiry year strictly between 2000 and 3000 counts as temporary, so an expiry year
      ' of 3000 or later marks a permanent license.
      _temporaryLicense = (ExpiresDate.Year > 2000 And ExpiresDate.Year < 3000)
      If ServiceUntilDate.Year > 2000 And Not _temporaryLicense Then
        ' The service check applies only to non-temporary licenses. It counts as exceeded when the
        ' service date falls before the build reference date.
        _serviceExceeded = ServiceUntilDate < _assemblyDate
        If _serviceExceeded Then
          _isValid = _isValid And (ServiceUntilDate < _assemblyDate.AddMonths(1))
        End If
      End If

      Try
        ' Messages are checked in priority order (portals, expiry, service, activation, then a
        ' host error), and the first match wins. A localization failure puts the exception text in
        ' the message instead.
        If PortalsExceeded Then
          _statusMessage = String.Format(Localization.GetString("LicensePortalsExceeded", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), MaxPortals)
        ElseIf Expired Then
          _statusMessage = String.Format(Localization.GetString("LicenseExpired", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), Expires)
        ElseIf ServiceExceeded Then
          _statusMessage = String.Format(Localization.GetString("LicenseServiceExceeded", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), ServiceUntilDate)
        ElseIf Activated Then
          _statusMessage = String.Format(Localization.GetString("LicenseActivated", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), Expires)
        Else
          _statusMessage = Localization.GetString("LicenseErrorHost", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
        End If
      Catch ex As Exception
        _statusMessage = ex.Message
      End Try

      Try
        ' The request must both use the host name "localhost" and be local. This overrides every
        ' earlier check and appends a note to the status message.
        If HttpContext.Current.Request.Url.Host.ToLower() = "localhost" AndAlso HttpContext.Current.Request.IsLocal Then
          _isValid = True
          _isLocalHost = True
          _statusMessage &= "(" & Localization.GetString("ValidLocalHost", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources") & ")"
        End If
      Catch ex As Exception
      End Try

    End Sub

    Public Property Email As String
      Get
        Return _email
      End Get
      Set(ByVal value As String)
        _email = value
      End Set
    End Property

    Public Property Invoice As String
      Get
        Return _invoice
      End Get
      Set(ByVal value As String)
        _invoice = value
      End Set
    End Property

    Public Property Expires As String
      Get
        Return _expires
      End Get
      Set(ByVal value As String)
        _expires = value
      End Set
    End Property

    Public ReadOnly Property ExpiresDate As Date
      Get
        Dim dValue As Date
        Try
          ' Unparseable text falls back to 30 days from now. With that fallback, Revalidate sees a
          ' temporary license that has not expired.
          dValue = Date.Parse(Expires)
        Catch ex As Exception
          dValue = Now.AddDays(30)
        End Try
        Return dValue
      End Get
    End Property

    Public Property ServiceUntil As String
      Get
        Return _serviceUntil
      End Get
      Set(ByVal value As String)
        _serviceUntil = value
      End Set
    End Property

    Public ReadOnly Property ServiceUntilDate As Date
      Get
        Dim dValue As Date
        Try
          ' Unparseable text gets the same 30-day-ahead fallback as ExpiresDate.
          dValue = Date.Parse(ServiceUntil)
        Catch ex As Exception
          dValue = Now.AddDays(30)
        End Try
        Return dValue
      End Get
    End Property

    Public Property MaxPortals As Integer
      Get
        Return _maxPortals
      End Get
      Set(ByVal value As Integer)
        _maxPortals = value
      End Set
    End Property

    Public Property Signature As String
      Get
        Return _signature
      End Get
      Set(ByVal value As String)
        _signature = value
      End Set
    End Property

    Public ReadOnly Property IsValid As Boolean
      Get
        Return _isValid
      End Get
    End Property
    Public ReadOnly Property Expired As Boolean
      Get
        Return _expired
      End Get
    End Property
    Public ReadOnly Property PortalsExceeded As Boolean
      Get
        Return _portalsExceeded
      End Get
    End Property


    Public ReadOnly Property TemporaryLicense() As Boolean
      Get
        Return _temporaryLicense
      End Get
    End Property
    Public ReadOnly Property ServiceExceeded() As Boolean
      Get
        Return _serviceExceeded
      End Get
    End Property

    Public ReadOnly Property InstallationIdentification() As String
      Get
        ' The host GUID and the installation key are joined with a dash. Because this value is
        ' part of Key, a signature only verifies on the installation it was issued for.
        Return Convert.ToString(Welnovel.DNN.Modules.DMX.Common.Globals.GetDotNetNukeHostSetting("GUID")) & "-" & Configuration.GetConfiguration.InstallationKey()
      End Get
    End Property

    Public ReadOnly Property StatusMessage As String
      Get
        Return _statusMessage
      End Get
    End Property

    Public ReadOnly Property MetabasePath() As String
      Get
        Return _metaBasePath
      End Get
    End Property
    Public ReadOnly Property IsLocalHost() As Boolean
      Get
        Return _isLocalHost
      End Get
    End Property

    Public ReadOnly Property IsTrialLicense As Boolean
      Get
        ' The invoice comparison is exact and case-sensitive.
        Return _invoice = "TRIAL"
      End Get
    End Property
    Public ReadOnly Property Activated As Boolean
      Get
        Return _activated
      End Get
    End Property
  End Class
End Namespace
