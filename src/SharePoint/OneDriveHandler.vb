' Turns a request to open a SharePoint or OneDrive item into a path inside a locally synced
' OneDrive folder, or else shows the item's web URL in a form. HandleOpenItemRequest calls
' GetOneDrivePathForRequest, which reads the current user's OneDrive account entries in the
' registry to get candidate local folders. It hands each folder to TryFindAndOpenItem, which tries
' exact-name matching and then sanitized-name matching. Both matchers walk down with TryFindItem
' and TryFindItemInFolderRec, and accept a file only if its size is within 20 bytes of the
' requested size. The result travels back through the ByRef foundPath, and the first match ends
' the search.
Imports Microsoft.Win32
Imports System.IO

Namespace SharePoint
    Public Class OneDriveHandler

        ''' <summary>
        ''' Returns the result of executing the local path when one is found. Otherwise it opens a
        ''' form for args.WebUrl, brings it to the front and returns True, so the fallback always
        ''' reports True.
        ''' </summary>
        Public Shared Function HandleOpenItemRequest(args As OpenLocalOneDriveItemRequest) As Boolean

            Dim foundPath As String = Nothing
            If GetOneDrivePathForRequest(args, foundPath) Then
                Return Functions.ExecutePathWithFailureMessage(foundPath, Nothing)
            Else
                Dim frm As New frmSharepointView(args.WebUrl, Nothing)
                frm.Show()
                WindowsApi.BringFormWindowToFront(frm, Nothing)
                Return True
            End If
        End Function

        ''' <summary>
        ''' Only accounts whose ConfiguredTenantId equals args.TenantID are searched, and each value
        ''' name under their Tenants subkey is used as a local folder path to test. Returns False
        ''' for a null request, an empty tenant, a missing accounts key or no match.
        ''' </summary>
        Public Shared Function GetOneDrivePathForRequest(args As OpenLocalOneDriveItemRequest, ByRef foundPath As String) As Boolean
            If args Is Nothing OrElse String.IsNullOrEmpty(args.TenantID) Then Return False
            Using accounts As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\OneDrive\Accounts")
                If accounts Is Nothing Then Return False
                For Each subKeyName In accounts.GetSubKeyNames
                    Using subKey As RegistryKey = accounts.OpenSubKey(subKeyName)
                        Dim tenantID As String = DirectCast(subKey.GetValue("ConfiguredTenantId"), String)
                        ' Accounts with no configured tenant are skipped, just like accounts for
                        ' other tenants.
                        If String.IsNullOrEmpty(tenantID) OrElse tenantID <> args.TenantID Then Continue For
                        Using tenants As RegistryKey = subKey.OpenSubKey("Tenants")
                            If tenants Is Nothing Then Continue For
                            For Each tenantSubKeyName In tenants.GetSubKeyNames
                                Using tenantSubKey As RegistryKey = tenants.OpenSubKey(tenantSubKeyName)
                                    For Each valueName In tenantSubKey.GetValueNames
                                        If TryFindAndOpenItem(valueName, args, foundPath) Then
                                            Return True
                                        End If
                                    Next
                                End Using
                            Next
                        End Using
                    End Using
                Next
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Exact-name matching runs before sanitized matching, so a folder whose real names match
        ''' the request wins over one that only matches after sanitizing.
        ''' </summary>
        Private Shared Function TryFindAndOpenItem(dirPath As String, args As OpenLocalOneDriveItemRequest, ByRef foundPath As String) As Boolean
            If TryFindAndOpenItemByName(dirPath, args, foundPath) Then Return True
            If TryFindAndOpenItemBySanitizedName(dirPath, args, foundPath) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Local folder names are compared in lowercase against the pattern "&lt;site&gt; -
        ''' &lt;something&gt;". For example, SiteName "Sales" with ParentDirectoryName "Reports"
        ''' matches a folder named "Sales - Reports". Candidates are tried in this order: the folder
        ''' as the item itself, the parent folder, the drive root, each SiteRelFilePath segment as
        ''' the root, and last a recursive search in folders whose name contains "onedrive".
        ''' </summary>
        Private Shared Function TryFindAndOpenItemByName(dirPath As String, args As OpenLocalOneDriveItemRequest, ByRef foundPath As String) As Boolean
            Dim dirPathInfo As New DirectoryInfo(dirPath)
            ' An empty file name means the target is the matched folder itself rather than
            ' something inside it.
            Dim fileName = If(String.IsNullOrEmpty(args.FileName), "", args.FileName.ToLower)
            Dim startWithName As String = Nothing
            If args.IsFolder Then
                startWithName = String.Format("{0} - {1}", args.SiteName.ToLower, fileName)
                If dirPathInfo.Name.ToLower = startWithName Then
                    foundPath = dirPathInfo.FullName
                    Return True
                End If
            End If
            startWithName = String.Format("{0} - {1}", args.SiteName.ToLower, args.ParentDirectoryName.ToLower)
            If dirPathInfo.Name.ToLower = startWithName Then
                If String.IsNullOrEmpty(fileName) Then
                    foundPath = dirPathInfo.FullName
                    Return True
                Else
                    ' A matching subfolder is accepted with no size test; only files go through
                    ' CheckFileSize.
                    If dirPathInfo.GetDirectories.Where(Function(f) f.Name.ToLower = fileName).Count > 0 Then
                        foundPath = System.IO.Path.Combine(dirPath, args.FileName)
                        Return True
                    Else
                        ' If the size check fails, CheckFileSize clears foundPath and the search
                        ' moves on to the next candidate pattern.
                        If dirPathInfo.GetFiles.Where(Function(f) f.Name.ToLower = fileName).Count > 0 Then
                            foundPath = System.IO.Path.Combine(dirPath, args.FileName)
                            If CheckFileSize(foundPath, args.Size) Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
            ' SiteRelFilePath is split on "/" into segments that are walked below the matched
            ' folder. A null or empty path gives no segments, so TryFindItem looks directly in the
            ' matched folder.
            Dim SiteRelFilePartParts = If(Not String.IsNullOrEmpty(args.SiteRelFilePath), args.SiteRelFilePath.Split("/"c), New String() {})
            startWithName = String.Format("{0} - {1}", args.SiteName.ToLower, args.DriveName.ToLower)

            If dirPathInfo.Name.ToLower = startWithName AndAlso TryFindItem(fileName, dirPathInfo, SiteRelFilePartParts, args.Size, foundPath) Then
                Return True
            End If

            Dim SiteFolderName As String = Nothing
            ' Any segment may itself be the synced root. With SiteRelFilePath "Shared/Team/Q1" and
            ' a local folder "Sales - Team", the match comes at i = 1, so only "Q1" is walked
            ' below it.
            For i = 0 To SiteRelFilePartParts.Length - 1
                SiteFolderName = SiteRelFilePartParts(i)
                startWithName = String.Format("{0} - {1}", args.SiteName.ToLower, SiteFolderName.ToLower)
                If dirPathInfo.Name.ToLower = startWithName AndAlso TryFindItem(fileName, dirPathInfo, SiteRelFilePartParts.Skip(i + 1).ToArray, args.Size, foundPath) Then
                    Return True
                End If
            Next

            ' For folders whose name contains "onedrive", the search goes by ObjectFolderName and
            ' ObjectFolderRelFilePath instead of by site prefix.
            If dirPathInfo.Name.ToLower.Contains("onedrive") Then
                Dim objectFolderRelFilePartParts() As String = If(Not String.IsNullOrEmpty(args.ObjectFolderRelFilePath), args.ObjectFolderRelFilePath.Split("/"c), New String() {})
                If TryFindItemInFolderRec(dirPathInfo.FullName, objectFolderRelFilePartParts, fileName, args.ObjectFolderName, 0, args.Size, foundPath) Then
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Runs the same steps as TryFindAndOpenItemByName, but every request name is sanitized first.
        ''' </summary>
        Private Shared Function TryFindAndOpenItemBySanitizedName(dirPath As String, args As OpenLocalOneDriveItemRequest, ByRef foundPath As String) As Boolean
            Dim dirPathInfo As New DirectoryInfo(dirPath)
            ' fileName is sanitized here, so any foundPath built from it below holds the lowercase
            ' sanitized name rather than the request's spelling.
            Dim fileName = GetSanitizedName(args.FileName)
            Dim sanitizedSiteName As String = GetSanitizedName(args.SiteName)
            Dim sanitizedParentDirectoryName As String = GetSanitizedName(args.ParentDirectoryName)
            Dim sanitizedDriveName As String = GetSanitizedName(args.DriveName)
            Dim startWithName As String = Nothing
            If args.IsFolder Then
                startWithName = String.Format("{0} - {1}", sanitizedSiteName, fileName)
                If dirPathInfo.Name.ToLower = startWithName Then
                    foundPath = dirPathInfo.FullName
                    Return True
                End If
            End If
            startWithName = String.Format("{0} - {1}", sanitizedSiteName, sanitizedParentDirectoryName)
            If dirPathInfo.Name.ToLower = startWithName Then
                If String.IsNullOrEmpty(fileName) Then
                    foundPath = dirPathInfo.FullName
                    Return True
                Else
                    If dirPathInfo.GetDirectories.Where(Function(f) f.Name.ToLower = fileName).Count > 0 Then
                        foundPath = System.IO.Path.Combine(dirPath, fileName)
                        Return True
                    Else
                        If dirPathInfo.GetFiles.Where(Function(f) f.Name.ToLower = fileName).Count > 0 Then
                            foundPath = System.IO.Path.Combine(dirPath, fileName)
                            If CheckFileSize(foundPath, args.Size) Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If

            Dim SiteRelFilePartParts As String() = If(Not String.IsNullOrEmpty(args.SiteRelFilePath), args.SiteRelFilePath.Split("/"c), New String() {})
            ' When the sanitized drive name is "documents", a site prefix ending in "dokumente" is
            ' tried as well, in that order.
            Dim possibleSanitizedDriveNames As New List(Of String)
            possibleSanitizedDriveNames.Add(sanitizedDriveName)
            If sanitizedDriveName = "documents" Then
                possibleSanitizedDriveNames.Add("dokumente")
            End If
            For Each possibleSanitizedDriveName In possibleSanitizedDriveNames
                startWithName = String.Format("{0} - {1}", sanitizedSiteName, possibleSanitizedDriveName)
                If dirPathInfo.Name.ToLower = startWithName AndAlso TryFindItem(fileName, dirPathInfo, SiteRelFilePartParts, args.Size, foundPath) Then
                    Return True
                End If
            Next

            Dim SiteFolderName As String = Nothing
            For i = 0 To SiteRelFilePartParts.Length - 1
                SiteFolderName = SiteRelFilePartParts(i)
                ' Path segments are sanitized before the site prefix is formed, unlike in the
                ' exact-name pass.
                startWithName = String.Format("{0} - {1}", sanitizedSiteName, GetSanitizedName(SiteFolderName))
                If dirPathInfo.Name.ToLower = startWithName AndAlso TryFindItem(fileName, dirPathInfo, SiteRelFilePartParts.Skip(i + 1).ToArray, args.Size, foundPath) Then
                    Return True
                End If
            Next

            If dirPathInfo.Name.ToLower.Contains("onedrive") Then
                Dim objectFolderRelFilePartParts() As String = If(Not String.IsNullOrEmpty(args.ObjectFolderRelFilePath), args.ObjectFolderRelFilePath.Split("/"c), New String() {})
                Dim sanitizedObjectFolderName = GetSanitizedName(args.ObjectFolderName)
                If TryFindItemInFolderRec(dirPathInfo.FullName, objectFolderRelFilePartParts, fileName, sanitizedObjectFolderName, 0, args.Size, foundPath) Then
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Searches curFolderPath and up to three levels below it (recLvl 0 to 3). At each level it
        ''' first tries a direct name match, then immediate children named objectFolderNumber (from
        ''' which the rest of the path is walked), then recursion into every child. The first
        ''' success returns with foundPath set.
        ''' </summary>
        Private Shared Function TryFindItemInFolderRec(curFolderPath As String, subfolders() As String, sanitizedFileName As String, objectFolderNumber As String, recLvl As Integer, fileSize As Long, ByRef foundPath As String) As Boolean
            If recLvl > 3 Then Return False
            If Not Directory.Exists(curFolderPath) Then Return False
            Dim curfolderInfo As New DirectoryInfo(curFolderPath)
            ' With an empty file name there is nothing to match directly, so only an object-folder
            ' match can succeed at this level.
            If Not String.IsNullOrEmpty(sanitizedFileName) Then
                If curfolderInfo.GetDirectories.Where(Function(f) f.Name.ToLower = sanitizedFileName).Count > 0 Then
                    foundPath = System.IO.Path.Combine(curFolderPath, sanitizedFileName)
                    Return True
                Else
                    If curfolderInfo.GetFiles.Where(Function(f) f.Name.ToLower = sanitizedFileName).Count > 0 Then
                        foundPath = System.IO.Path.Combine(curFolderPath, sanitizedFileName)
                        If CheckFileSize(foundPath, fileSize) Then
                            Return True
                        End If
                    End If
                End If
            End If

            Dim subDirectoryInfos As DirectoryInfo() = curfolderInfo.GetDirectories
            For Each subDirectoryInfo In subDirectoryInfos
                If subDirectoryInfo.Name.ToLower = objectFolderNumber Then
                    ' Only the segments after objectFolderNumber are walked below the match. With
                    ' subfolders {"a","123","b"} and "123", IndexOf gives 1 and only {"b"} is
                    ' walked. A number not in the list gives -1, so Skip(0) walks every segment.
                    If TryFindItem(sanitizedFileName, subDirectoryInfo, subfolders.Skip(Array.IndexOf(subfolders, objectFolderNumber) + 1).ToArray, fileSize, foundPath) Then
                        Return True
                    End If
                End If
            Next

            For Each subDirectoryInfo In subDirectoryInfos
                If TryFindItemInFolderRec(subDirectoryInfo.FullName, subfolders, sanitizedFileName, objectFolderNumber, recLvl + 1, fileSize, foundPath) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Descends from dirPathInfo one segment at a time, then looks for the item in the folder
        ''' it reaches. With no segments, the search happens in dirPathInfo itself.
        ''' </summary>
        Private Shared Function TryFindItem(sanitizedFileName As String, dirPathInfo As DirectoryInfo, subfolders As String(), fileSize As Long, ByRef foundPath As String) As Boolean
            Dim curFolderPath = dirPathInfo.FullName
            Dim abort = False
            For Each folder In subfolders
                ' Each segment is tried as written first, then in sanitized form, and the walk
                ' stops with False if neither folder exists. An empty segment, such as the first
                ' one from a path starting with "/", leaves the path unchanged, because
                ' Path.Combine with an empty second part returns the first.
                If Directory.Exists(System.IO.Path.Combine(curFolderPath, folder)) Then
                    curFolderPath = System.IO.Path.Combine(curFolderPath, folder)
                Else
                    curFolderPath = System.IO.Path.Combine(curFolderPath, GetSanitizedName(folder))
                    If Not Directory.Exists(curFolderPath) Then
                        abort = True
                        Exit For
                    End If
                End If
            Next
            If Not abort Then
                Dim curfolderInfo As New DirectoryInfo(curFolderPath)
                ' With no file name, the folder reached by the walk is the result.
                If String.IsNullOrEmpty(sanitizedFileName) Then
                    foundPath = curfolderInfo.FullName
                    Return True
                Else
                    If curfolderInfo.GetDirectories.Where(Function(fi) fi.Name.ToLower = sanitizedFileName).Count > 0 Then
                        foundPath = System.IO.Path.Combine(curfolderInfo.FullName, sanitizedFileName)
                        Return True
                    Else
                        If curfolderInfo.GetFiles.Where(Function(fi) fi.Name.ToLower = sanitizedFileName).Count > 0 Then
                            foundPath = System.IO.Path.Combine(curfolderInfo.FullName, sanitizedFileName)
                            If CheckFileSize(foundPath, fileSize) Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Accepts a file whose length is within 20 bytes of the requested size. For a requested
        ''' 1000 bytes, 1015 passes, while 1030 fails and sets foundPath to Nothing so callers never
        ''' keep a rejected path.
        ''' </summary>
        Private Shared Function CheckFileSize(ByRef foundPath As String, fileSize As Long) As Boolean
            If String.IsNullOrEmpty(foundPath) Then Return False
            Dim foundFileInfo As New FileInfo(foundPath)
            If Math.Abs(foundFileInfo.Length - fileSize) > 20 Then
                foundPath = Nothing
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Produces the lowercase, special-character-stripped form used by sanitized matching; null
        ''' or empty input yields "".
        ''' </summary>
        Private Shared Function GetSanitizedName(name As String) As String
            If String.IsNullOrEmpty(name) Then Return ""
            name = name.ToLower
            name = Functions.GetStringWithoutOneDriveSpecialChars(name)
            ' The loop is needed because one Replace pass can leave doubles: three spaces become
            ' two, so it runs again until only single spaces remain.
            While name.IndexOf("  ") >= 0
                name = name.Replace("  ", " ")
            End While
            Return name
        End Function
    End Class
End Namespace
