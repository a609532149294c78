''' <summary>
''' Carries the data needed to open a OneDrive or SharePoint item locally: its tenant, site, drive
''' and relative paths, name, size, web URL and whether it is a folder.
''' </summary>
Public Class OpenLocalOneDriveItemRequest
   
    Public Property TenantID As String

    Public Property FileName As String

    Public Property SiteRelFilePath As String

    Public Property DriveName As String

    Public Property ParentDirectoryName As String

    Public Property ObjectFolderName As String

    Public Property ObjectFolderRelFilePath As String

    Public Property SiteName As String

    Public Property Size As Long

    Public Property WebUrl As String

    Public Property IsFolder As Boolean


End Class
