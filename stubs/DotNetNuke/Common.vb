' Stand-in for DotNetNuke.Common (Globals, DataCache) and DotNetNuke.Services (Localization,
' Exceptions): the members DocView calls, working on the running site.
Imports System.Web.Caching
Imports System.Web.UI

Namespace DotNetNuke.Common
  Public Module Globals
    Private _applicationMapPath As String

    ''' <summary>The site's folder; set by tests that run outside a site.</summary>
    Public Property ApplicationMapPath As String
      Get
        If _applicationMapPath Is Nothing Then _applicationMapPath = If(HttpRuntime.AppDomainAppPath, IO.Directory.GetCurrentDirectory())
        Return _applicationMapPath
      End Get
      Set(value As String)
        _applicationMapPath = value
      End Set
    End Property

    Public ReadOnly Property ApplicationPath As String
      Get
        If HttpContext.Current Is Nothing Then Return ""
        Return HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c)
      End Get
    End Property

    Public Function ResolveUrl(url As String) As String
      If url.StartsWith("~") Then Return ApplicationPath & url.Substring(1)
      Return url
    End Function

    Public Function NavigateURL(TabID As Integer) As String
      Return NavigateURL(TabID, "")
    End Function

    ''' <summary>
    ''' Builds a plain Default.aspx?tabid= link with ctl and the extra parameters appended as given,
    ''' whereas DotNetNuke's NavigateURL also passes the link through its friendly URL provider when
    ''' friendly URLs are turned on.
    ''' </summary>
    Public Function NavigateURL(TabID As Integer, ControlKey As String, ParamArray AdditionalParameters() As String) As String
      Dim url As String = ApplicationPath & "/Default.aspx?tabid=" & TabID.ToString
      If ControlKey <> "" Then url &= "&ctl=" & ControlKey
      For Each param As String In AdditionalParameters
        url &= "&" & param
      Next
      Return url
    End Function

    Public Function ConvertDataReaderToDataTable(reader As IDataReader) As DataTable
      Dim table As New DataTable
      Try
        For i As Integer = 0 To reader.FieldCount - 1
          table.Columns.Add(reader.GetName(i), reader.GetFieldType(i))
        Next
        While reader.Read()
          Dim values(reader.FieldCount - 1) As Object
          reader.GetValues(values)
          table.Rows.Add(values)
        End While
      Finally
        reader.Close()
      End Try
      Return table
    End Function
  End Module
End Namespace

Namespace DotNetNuke.Common.Utilities
  ''' <summary>The site's cache: HttpRuntime.Cache.</summary>
  Public Class DataCache
    Public Shared Function GetCache(CacheKey As String) As Object
      Return HttpRuntime.Cache(CacheKey)
    End Function

    Public Shared Sub SetCache(CacheKey As String, objObject As Object)
      HttpRuntime.Cache.Insert(CacheKey, objObject)
    End Sub

    Public Shared Sub SetCache(CacheKey As String, objObject As Object, AbsoluteExpiration As DateTime)
      HttpRuntime.Cache.Insert(CacheKey, objObject, Nothing, AbsoluteExpiration, Cache.NoSlidingExpiration)
    End Sub
  End Class
End Namespace

Namespace DotNetNuke.Services.Localization
  ''' <summary>Reads "key" from "&lt;file&gt;.resx" under the site; a key without a dot reads "key.Text".</summary>
  Public Class Localization
    Public Const LocalResourceDirectory As String = "App_LocalResources"

    ''' <summary>
    ''' This stub reads only the culture-neutral .resx file and gives an empty string when the file
    ''' or key is missing, whereas DotNetNuke's GetString also looks in the resource files for the
    ''' current culture and for the portal.
    ''' </summary>
    Public Shared Function GetString(name As String, ResourceFileRoot As String) As String
      If name.IndexOf("."c) < 0 Then name &= ".Text"
      Dim relative As String = ResourceFileRoot.TrimStart("~"c)
      If Common.Globals.ApplicationPath <> "" AndAlso relative.StartsWith(Common.Globals.ApplicationPath & "/") Then relative = relative.Substring(Common.Globals.ApplicationPath.Length)
      Dim file As String = IO.Path.Combine(Common.Globals.ApplicationMapPath, relative.TrimStart("/"c).Replace("/"c, IO.Path.DirectorySeparatorChar) & ".resx")
      If Not IO.File.Exists(file) Then Return ""
      For Each data As XElement In XDocument.Load(file).Root.Elements("data")
        If data.@name = name Then Return data.<value>.Value
      Next
      Return ""
    End Function
  End Class
End Namespace

Namespace DotNetNuke.Services.Exceptions
  Public Class Exceptions
    ''' <summary>Appends the exception to App_Data/Errors.log.</summary>
    Public Shared Sub LogException(exc As Exception)
      Try
        IO.File.AppendAllText(IO.Path.Combine(Common.Globals.ApplicationMapPath, "App_Data", "Errors.log"), Now.ToString("u") & " " & exc.ToString & vbLf)
      Catch
      End Try
    End Sub

    ''' <summary>Logs it and shows the message in place of the module's content.</summary>
    Public Shared Sub ProcessModuleLoadException(ctrl As Control, exc As Exception)
      LogException(exc)
      If HttpContext.Current IsNot Nothing Then HttpContext.Current.Items("ModuleLoadError") = exc.Message
      ctrl.Controls.AddAt(0, New LiteralControl("<div class=""NormalRed"">Error: " & HttpUtility.HtmlEncode(exc.Message) & "</div>"))
    End Sub
  End Class
End Namespace
