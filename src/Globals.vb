' Provides shared helpers for random strings and numbers, user display names, writing stream text
' to disk, resolving child entries of a collection by original file name, and mapping a file
' extension to a portal's file-type key. Both random helpers draw from VB's Rnd, so they share its
' global generator state. GetChildId is not read-only: when it finds only older versions of a
' file, it deletes their stored files and entries before returning -1.
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Localization
Imports System.Web
Imports System.Web.Mail

Public Class Globals

  Public Shared Function RandomString(MinLength As Integer, MaxLength As Integer, Optional PermittedCharacters As String = glbRegularCharacters) As String

    ' The length is uniform over MinLength..MaxLength inclusive; for example, 5 and 8 give
    ' Int(Rnd()*4) in 0..3, so a length of 5 to 8.
    Dim intLength As Integer = CInt(MinLength + Int(Rnd() * (MaxLength - MinLength + 1)))
    Dim intCnt As Integer
    Dim strOutput As String = ""
    Dim intMax As Integer = Len(PermittedCharacters)

    For intCnt = 1 To intLength
      ' Mid is 1-based, so Int(Rnd()*intMax)+1 picks a position from 1 to intMax, and every
      ' permitted character is equally likely. An empty PermittedCharacters makes each pick an
      ' empty string, so the result is empty.
      strOutput = strOutput & Mid(PermittedCharacters, CInt(Int(Rnd() * intMax) + 1), 1)
    Next

    Return strOutput

  End Function
  Public Const glbRegularCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
  Public Shared Function RandomNumber(MinValue As Integer, MaxValue As Integer) As Integer
    ' The range is inclusive at both ends, using the same formula as RandomString; for example,
    ' (1, 6) yields 1 to 6.
    Return CInt(MinValue + Int(Rnd() * (MaxValue - MinValue + 1)))
  End Function

  Public Const glbResourceFile As String = "DesktopModules/Welnovel/DMX/Addons/DocView/App_LocalResources/SharedResources"

  Public Shared Function GetUserFullname(PortalId As Integer, UserId As Integer) As String
    Dim user As DotNetNuke.Entities.Users.UserInfo = New DotNetNuke.Entities.Users.UserController().GetUser(PortalId, UserId)
    ' An unknown user gives an empty string rather than Nothing, so callers can concatenate the
    ' result directly.
    If user Is Nothing Then
      Return ""
    Else
      Return user.DisplayName
    End If

  End Function

  Public Shared Sub SaveStreamToDisk(Filename As String, ByRef stream As System.IO.Stream)
    ' The whole stream is decoded as text from its current position with StreamReader's default
    ' UTF-8 decoding, then handed to the shared text writer.
    Dim reader As System.IO.StreamReader = New System.IO.StreamReader(stream)
    Dim str As String = reader.ReadToEnd()
    Welnovel.DNN.Modules.DMX.Common.Globals.SaveTextToFile(Filename, str)
  End Sub

  Public Shared Function GetChildId(PortalId As Integer, EntryId As Integer, Version As Integer, RequestKey As String, UserID As Integer) As Integer
    Dim strExistingFile As String = ""

    Dim entries As List(Of Entities.Entries.EntryInfo) = Entities.Entries.EntriesController.GetCollectionContents(PortalId, EntryId, UserID, False, Threading.Thread.CurrentThread.CurrentUICulture.Name, False, False, False, True)

    ' A match at the requested version or newer returns its id at once. An older match only
    ' records its title, and the last older one seen wins.
    For Each child As Entities.Entries.EntryInfo In entries
      If child.OriginalFileName = RequestKey Then
        If child.Version < Version Then
          strExistingFile = child.Title
        Else
          Return child.EntryId
        End If
      End If
    Next

    ' Every child sharing the recorded title has its stored file deleted and then its entry
    ' removed. -1 is returned both after this cleanup and when nothing matched at all.
    If strExistingFile <> "" Then
      For Each child As Entities.Entries.EntryInfo In entries
        If child.Title = strExistingFile Then
          Services.Storage.StorageProvider.Instance(PortalId).DeleteFile(PortalId, child.EntryId)
          Entities.Entries.EntriesController.DeleteEntry(child)
        End If
      Next
    End If
    Return -1
  End Function

  Public Shared Function GetFileType(PortalId As Integer, FileExtension As String) As String
    Dim dtbExtensions As DataTable
    dtbExtensions = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(Data.DataProvider.Instance().GetExtensionsByPortal(PortalId))
    dtbExtensions.CaseSensitive = False
    ' All dots are removed, so ".pdf" and "pdf" look up the same extension.
    FileExtension = FileExtension.Replace(".", "")

    Dim dVFiles As New DataView(dtbExtensions)
    ' Custom is wrapped in semicolons so LIKE matches whole list items only: "doc;docx" becomes
    ' ";doc;docx;", which matches "%;doc;%" but not "%;do;%". Single quotes are doubled to keep
    ' the filter expression valid.
    dVFiles.RowFilter = "ExtensionKey LIKE 'File.%' AND ';' + Custom + ';' LIKE '%;" & FileExtension.Replace("'", "''") & ";%' AND NOT IsPrivate"

    If dVFiles.Count = 0 Then
      Return "File.Unknown"
    Else
      ' When several rows match, the first row in the view wins.
      Return CStr(dVFiles(0)("ExtensionKey"))
    End If

  End Function
End Class
