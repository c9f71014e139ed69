' Holds one module's display settings, read from the DotNetNuke module settings and from the entry
' at RootId, and builds the SQL WHERE fragment that filters entries by category. GetModuleSettings
' is the usual way in: it returns the instance cached under "DMXModule" plus the module id, or
' builds and caches a new one. SaveSettings writes each typed property back as a string, refreshes
' IsCollection and puts this instance in the cache under the same key. WhereClause builds the
' category filter lazily, and the filter is dropped whenever Categories, Inclusive or
' ShowAllFolders is set.
Imports System
Imports Welnovel.DNN.Modules.DMX.Common

Namespace Common
Public Class ModuleSettings
    Private _moduleId As Int32 = -1
    Private _portalId As Int32 = -1
    Private _settings As Hashtable = Nothing
    Private _rootId As Int32 = 0
    Private _isCollection As Boolean = True
    Private _controlToLoad As String = ""
    Private _maxWidth As Int32 = 500
    Private _maxHeight As Int32 = 500
    Private _cacheTime As Int32 = 1200
    Private _Categories As String = ""
    ''' <summary>
    ''' Nothing means the filter is rebuilt on the next read of WhereClause.
    ''' </summary>
    Private _whereClause As String = Nothing
    Private _Inclusive As Boolean = False
    Private _showAllFolders As Boolean = True

    Public Sub New(ByVal PortalId As Integer, ByVal ModuleId As Integer)
        _moduleId = ModuleId
        _portalId = PortalId
        _settings = (New DotNetNuke.Entities.Modules.ModuleController).GetModuleSettings(ModuleId)
        _settings.ReadValue("RootId", RootId)
        _settings.ReadValue("ControlToLoad", ControlToLoad)
        _settings.ReadValue("MaxWidth", MaxWidth)
        _settings.ReadValue("MaxHeight", MaxHeight)
        _settings.ReadValue("CacheTime", CacheTime)
        _settings.ReadValue("Categories", Categories)
        _settings.ReadValue("Inclusive", Inclusive)
        _settings.ReadValue("ShowAllFolders", ShowAllFolders)
        ' Any failure here, such as no entry for RootId, leaves IsCollection at its default of
        ' True. SaveSettings looks it up again for a changed RootId.
        Try
            _isCollection = Entities.Entries.EntriesController.GetEntry(PortalId, RootId).IsCollection
        Catch
        End Try
    End Sub


    Public Sub SaveSettings()
        With New DotNetNuke.Entities.Modules.ModuleController()
            .UpdateModuleSetting(_moduleId, "RootId", RootId.ToString)
            .UpdateModuleSetting(_moduleId, "ControlToLoad", ControlToLoad)
            .UpdateModuleSetting(_moduleId, "MaxWidth", MaxWidth.ToString)
            .UpdateModuleSetting(_moduleId, "MaxHeight", MaxHeight.ToString)
            .UpdateModuleSetting(_moduleId, "CacheTime", CacheTime.ToString)
            .UpdateModuleSetting(_moduleId, "Categories", Categories)
            .UpdateModuleSetting(_moduleId, "Inclusive", Inclusive.ToString)
            .UpdateModuleSetting(_moduleId, "ShowAllFolders", ShowAllFolders.ToString)
        End With
        Try
            ' A failed lookup keeps the previous IsCollection value rather than resetting it.
            _isCollection = Entities.Entries.EntriesController.GetEntry(_portalId, RootId).IsCollection
        Catch
        End Try
        ' The cache now holds this instance, so GetModuleSettings returns it without building a
        ' new one.
        DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey(_moduleId), Me)
    End Sub

    ''' <summary>
    ''' Reads and writes the raw settings table as loaded. A value set here is not written by
    ''' SaveSettings and does not change the typed properties.
    ''' </summary>
    Default Public Property Item(ByVal key As String) As Object
        Get
            Return _settings(key)
        End Get
        Set(ByVal value As Object)
            _settings(key) = value
        End Set
    End Property
    Public Property RootId() As Integer
        Get
            Return _rootId
        End Get
        Set(ByVal value As Integer)
            _rootId = value
        End Set
    End Property
    Public ReadOnly Property IsCollection() As Boolean
        Get
            Return _isCollection
        End Get
    End Property
    Public Property ControlToLoad() As String
        Get
            Return _controlToLoad
        End Get
        Set(ByVal value As String)
            _controlToLoad = value
        End Set
    End Property
    Public Property MaxHeight() As Int32
        Get
            Return _maxHeight
        End Get
        Set(ByVal value As Int32)
            _maxHeight = value
        End Set
    End Property
    Public Property MaxWidth() As Int32
        Get
            Return _maxWidth
        End Get
        Set(ByVal value As Int32)
            _maxWidth = value
        End Set
    End Property
    Public Property CacheTime() As Int32
        Get
            Return _cacheTime
        End Get
        Set(ByVal value As Int32)
            _cacheTime = value
        End Set
    End Property
    Public Property Categories() As String
        Get
            Return _Categories
        End Get
        Set(ByVal Value As String)

            _Categories = Value
            _whereClause = Nothing
        End Set
    End Property
    Public Property WhereClause() As String
        Get
            If (_whereClause Is Nothing) Then
                ' The clause is built in a local, so a request reading it meanwhile never sees it
                ' half-built.
                Dim clause As String = "WHERE "
                ' Example: Categories ";3;x;7;" becomes "3,x,7" here, and the loop below drops
                ' "x", leaving "3,7".
                Dim temp As String = Categories.Replace(";", ",").Trim(",")
                ' only numeric category ids go into the query
                Dim ids As New List(Of String)
                For Each id As String In temp.Split(",")
                    Dim parsed As Integer
                    If Integer.TryParse(id.Trim, parsed) Then
                        ' Formatting the parsed number again also turns an entry such as " 07"
                        ' into "7".
                        ids.Add(parsed.ToString)
                    End If
                Next
                temp = String.Join(",", ids)
                Dim len As Int32 = 1
                If Inclusive Then
                    ' Inclusive requires an entry to carry every listed category: for "3,7" the
                    ' count must reach 2. Otherwise a single match on any listed category is
                    ' enough.
                    len = temp.Split(",").Length
                End If

                If (temp <> "") Then
                    ' For "3,7" with Inclusive and ShowAllFolders set, the result is "WHERE
                    ' ((SELECT COUNT(...) ... IN (3,7))>=2 OR e.EntryType LIKE 'Collection%') AND
                    ' e.Deleted=0 AND e.CollectionId=".
                    clause &= "((SELECT COUNT(ec.EntryId) FROM {databaseOwner}{objectQualifier}DMX_EntryCategories ec WHERE ec.EntryId=e.EntryId AND ec.CategoryId IN (" & temp & "))>=" & len.ToString
                    ' ShowAllFolders lets any entry whose type starts with "Collection" through,
                    ' whatever its categories.
                    If ShowAllFolders Then
                        clause &= " OR e.EntryType LIKE 'Collection%') AND"
                    Else
                        clause &= ") AND"
                    End If
                End If
                ' With no categories, the clause only filters out deleted entries. In every case
                ' it ends at "e.CollectionId=", so the caller must append the collection id.
                clause &= " e.Deleted=0 AND e.CollectionId="
                _whereClause = clause
            End If

            Return _whereClause
        End Get
        Set(ByVal Value As String)
            ' A value set here stands until Categories, Inclusive or ShowAllFolders is set again.
            _whereClause = Value
        End Set
    End Property
    Public Property Inclusive() As Boolean
        Get
            Return _Inclusive
        End Get
        Set(ByVal value As Boolean)
            _Inclusive = value
            _whereClause = Nothing
        End Set
    End Property
    Public Property ShowAllFolders() As Boolean
        Get
            Return _showAllFolders
        End Get
        Set(ByVal value As Boolean)
            _showAllFolders = value
            _whereClause = Nothing
        End Set
    End Property
    Public Shared Function GetModuleSettings(ByVal PortalId As Integer, ByVal ModuleId As Integer) As ModuleSettings
        Dim modSettings As ModuleSettings = Nothing
        Try
            ' Any exception from the cache read, such as a stored object of another type, is
            ' swallowed and treated as a miss.
            modSettings = DotNetNuke.Common.Utilities.DataCache.GetCache(CacheKey(ModuleId))
        Catch
        End Try
        If (modSettings Is Nothing) Then
            modSettings = New ModuleSettings(PortalId, ModuleId)
            DotNetNuke.Common.Utilities.DataCache.SetCache(CacheKey(ModuleId), modSettings)
        End If
        Return modSettings
    End Function
    Private Shared Function CacheKey(ByVal ModuleId As Integer) As String
        ' One key per module, for example "DMXModule42", used both by the cache read here and by
        ' the write in SaveSettings.
        Return "DMXModule" & ModuleId.ToString
    End Function

End Class
End Namespace
