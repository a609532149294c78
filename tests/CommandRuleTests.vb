Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The rules the server commands rest on: HandleCommand's parsing, the Teams client check, and the
''' search of SharePoint.OneDriveHandler for a local copy.
''' </summary>
<TestFixture, Order(7)>
Public Class CommandRuleTests

    ''' <summary>
    ''' A hub whose address is never served and whose credentials are empty: the tests call
    ''' HandleCommand directly, so no connection is needed.
    ''' </summary>
    Private Shared Function Hub() As ejWebApiRemoteHub
        ProgramHost.LogText()
        Return New ejWebApiRemoteHub("http://127.0.0.1:1", "", "", False)
    End Function

    ''' <summary>
    ''' HandleCommand is not public, so it is called by name through ProgramHost.Invoke.
    ''' </summary>
    Private Shared Sub Handle(hub As ejWebApiRemoteHub, command As String)
        ProgramHost.Invoke(hub, "HandleCommand", command)
    End Sub

    <Test>
    Public Sub IdsAndSetDefaultAreReadOnlyAsIntegers()
        Dim wp = Hub()
        Dim shortcut As Integer = -1, setdefaults As New List(Of Boolean)
        AddHandler wp.OnOpenShortCut, Sub(id, path, idsc) shortcut = id
        AddHandler wp.OnOpenShortCutNewDialog, Sub(idtable, idobject, setdefault, filter) setdefaults.Add(setdefault)

        ' A non-numeric id gives 0 instead of stopping the command.
        Handle(wp, "app:openshortcut?id=abc&path=x")
        Assert.AreEqual(0, shortcut)
        ' setdefault is read as an integer, not as a boolean word: "true" gives False, "2" gives
        ' True and a missing value gives False, as the array below checks in order.
        Handle(wp, "app:newshortcut?setdefault=true")
        Handle(wp, "app:newshortcut?setdefault=2")
        Handle(wp, "app:newshortcut")
        Assert.AreEqual({False, True, False}, setdefaults.ToArray())
    End Sub

    <Test>
    Public Sub NoTeamsChatWithoutMailsAndNoOneDriveItemWithANonNumericSize()
        Dim wp = Hub()
        Dim raised As Integer
        AddHandler wp.OnOpenTeamsChat, Sub(mails) raised += 1
        AddHandler wp.OnOpenOneDriveItem, Sub(item) raised += 1

        ' An empty mail list, a size that is not a number and an unknown command must each raise
        ' no event; the log must still show an InvalidCastException from these commands.
        Handle(wp, "app:openteamschat?mails=")
        Handle(wp, "app:openonedriveitem?tenantid=t&size=big")
        Handle(wp, "app:somethingelse?x=1")
        Assert.AreEqual(0, raised)
        StringAssert.Contains("InvalidCastException", ProgramHost.LogText())
    End Sub

    <Test>
    Public Sub TheTeamsClientCountsAsInstalledWithItsProtocolKey()
        ' An empty msteams key under ClassesRoot is enough to count the client as installed;
        ' deleting it makes the check false again.
        Using key = Registry.ClassesRoot.CreateSubKey("msteams")
        End Using
        Assert.IsTrue(Functions.IsTeamsClientInstalled())
        Registry.ClassesRoot.DeleteSubKeyTree("msteams")
        Assert.IsFalse(Functions.IsTeamsClientInstalled())
    End Sub

#Region "OneDrive"

    ''' <summary>
    ''' A new, uniquely named folder for each test, so files left by one test never match another's
    ''' request.
    ''' </summary>
    Private _root As String

    ''' <summary>
    ''' An account of tenant T1 whose synced folders (the value names of its Tenants subkey) lie
    ''' under a temporary folder.
    ''' </summary>
    <SetUp>
    Public Sub CreateAccount()
        ' Business1 belongs to tenant T1, the tenant every Request asks for, and starts with an
        ' empty Tenants subkey; Business2 belongs to T2 and has none until Synced adds one.
        _root = Path.Combine(Path.GetTempPath(), "remoteapp-tests", "onedrive-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(_root)
        Using account = Registry.CurrentUser.CreateSubKey("Software\Microsoft\OneDrive\Accounts\Business1")
            account.SetValue("ConfiguredTenantId", "T1")
            account.CreateSubKey("Tenants").Dispose()
        End Using
        Using other = Registry.CurrentUser.CreateSubKey("Software\Microsoft\OneDrive\Accounts\Business2")
            other.SetValue("ConfiguredTenantId", "T2")
        End Using
    End Sub

    <TearDown>
    Public Sub DeleteAccount()
        Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\OneDrive\Accounts")
    End Sub

    ''' <summary>
    ''' Each folder is created under _root, and its full path is written as a value name with empty
    ''' data under the account's Tenants\Company key, which is where the search reads synced folders
    ''' from.
    ''' </summary>
    Private Function Synced(account As String, ParamArray folders As String()) As String()
        Using tenant = Registry.CurrentUser.CreateSubKey($"Software\Microsoft\OneDrive\Accounts\{account}\Tenants\Company")
            For Each folder In folders
                Directory.CreateDirectory(Path.Combine(_root, folder))
                tenant.SetValue(Path.Combine(_root, folder), "")
            Next
        End Using
        Return folders
    End Function

    Private Function NewFile(relativePath As String, size As Integer) As String
        Dim file = Path.Combine(_root, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' Writes size zero bytes; a size of 0 gives New Byte(-1), an empty array, so an empty file
        ' is possible.
        IO.File.WriteAllBytes(file, New Byte(size - 1) {})
        Return file
    End Function

    ''' <summary>
    ''' By default the request is for tenant T1, plan.txt of 100 bytes, site Fairs, drive Documents
    ''' under Projects/P-0005, with object folder p-0005.
    ''' </summary>
    Private Shared Function Request(Optional fileName As String = "plan.txt", Optional size As Long = 100) As OpenLocalOneDriveItemRequest
        Return New OpenLocalOneDriveItemRequest With {
            .TenantID = "T1", .FileName = fileName, .Size = size, .SiteName = "Fairs", .ParentDirectoryName = "P-0005",
            .DriveName = "Documents", .SiteRelFilePath = "Projects/P-0005", .ObjectFolderName = "p-0005", .ObjectFolderRelFilePath = ""}
    End Function

    ''' <summary>
    ''' The path comes back through the ByRef argument; it stays Nothing when no local copy is
    ''' found, and the method's own return value is not used.
    ''' </summary>
    Private Shared Function Find(args As OpenLocalOneDriveItemRequest) As String
        Dim found As String = Nothing
        SharePoint.OneDriveHandler.GetOneDrivePathForRequest(args, found)
        Return found
    End Function

    <Test>
    Public Sub OnlyTheTenantsFoldersAreSearchedAndTheDriveRootIsWalkedAlongThePath()
        ' The folder's name matches site and object folder, and plan.txt in it has the right size,
        ' but it is synced by the T2 account, so the T1 request must not find it.
        Synced("Business2", "fairs - p-0005")
        NewFile("fairs - p-0005/plan.txt", 100)
        Assert.IsNull(Find(Request()), "another tenant's folders")

        ' "fairs - documents" is site name and drive name; the file is found by following
        ' SiteRelFilePath below it, while the Business2 copy with the same name and size is still
        ' passed over.
        Synced("Business1", "fairs - documents")
        NewFile("fairs - documents/Projects/P-0005/plan.txt", 100)
        Assert.AreEqual(Path.Combine(_root, "fairs - documents", "Projects", "P-0005", "plan.txt"), Find(Request()))
    End Sub

    <Test>
    Public Sub AFileCountsWithin20BytesOfItsSize()
        ' A 1000-byte file answers a request for 1020 bytes (a difference of 20) but not for 1021
        ' (a difference of 21).
        Synced("Business1", "fairs - p-0005")
        NewFile("fairs - p-0005/plan.txt", 1000)
        Assert.IsNotNull(Find(Request(size:=1020)))
        Assert.IsNull(Find(Request(size:=1021)))
    End Sub

    <Test>
    Public Sub SanitizedNamesAndDokumenteForDocumentsAreFound()
        ' The site "Fairs:  Team" must match the folder "fairs team", so the colon and the doubled
        ' space are dropped, and "dokumente" must stand for the drive Documents.
        Synced("Business1", "fairs team - dokumente")
        NewFile("fairs team - dokumente/Projects/P-0005/plan.txt", 100)
        Dim args = Request()
        args.SiteName = "Fairs:  Team"
        Assert.AreEqual(Path.Combine(_root, "fairs team - dokumente", "Projects", "P-0005", "plan.txt"), Find(args))

        ' a file name the sanitizing shortens gives the local file's path
        Synced("Business1", "fairs team - p-0005")
        ' The dokumente folder holds no siteplan.txt under Projects/P-0005, so this match must
        ' come from the folder made of site and object folder name, "fairs team - p-0005".
        NewFile("fairs team - p-0005/siteplan.txt", 100)
        args.FileName = "site?plan.txt"
        Assert.AreEqual(Path.Combine(_root, "fairs team - p-0005", "siteplan.txt"), Find(args))
    End Sub

    <Test>
    Public Sub TheOneDriveFolderIsSearchedFourLevelsDeep()
        Synced("Business1", "OneDrive - Company")
        ' plan.txt lies in a/b/c and is found; deep.txt lies one folder lower, in a/b/c/d, and is
        ' not.
        NewFile("OneDrive - Company/a/b/c/plan.txt", 100)
        NewFile("OneDrive - Company/a/b/c/d/deep.txt", 100)
        Assert.AreEqual(Path.Combine(_root, "OneDrive - Company", "a", "b", "c", "plan.txt"), Find(Request()))
        Assert.IsNull(Find(Request("deep.txt")))
    End Sub

#End Region

End Class
