' Carries out one context-menu action, chosen by Verb, on the paths in TargetFiles, and hands rule
' storage, settings and service control to the inPF helper. ExecuteMenu sends each verb to a
' private routine. The backup verbs add or remove include and exclude rules for each path, set the
' reload flag, then stop the running service. The extension verbs edit a separator-delimited list
' of excluded file types, and the sync and packer verbs copy the paths or hand them off. Some
' verbs also start a helper executable from inPF.WorkFolder. TargetFiles, Verb and inPF must be
' set before ExecuteMenu runs, because the routines read them without checking for Nothing.
Imports System.IO


Public Class ExecuteRightMenuClass
    ''' <summary>
    ''' AddExcludeFileList and RemoveExcludeFileList read only element 0, so an empty array makes
    ''' GetValue(0) throw there; the other routines check Length and loop over every element.
    ''' </summary>
    Public TargetFiles() As String '要執行的檔案
    Public Verb As String
    <CLSCompliant(False)> Public SAPI As obsaZaDLL.ServerAPI
    <CLSCompliant(False)> Public inPF As obsaZaDLL.PublicFunction
    ''' <summary>
    ''' Pause in milliseconds between paths in the rule loops.
    ''' </summary>
    Private ThreadSleep As Integer = 100

    ''' <summary>
    ''' Verb is matched exactly and case-sensitively; a value matching no Case falls to Case Else
    ''' and does nothing.
    ''' </summary>
    Public Sub ExecuteMenu()
        Dim IsLogoutMode As Boolean = False
        If inPF.USERID = "" Or inPF.userPassword = "" Then
            IsLogoutMode = True
        End If

        Select Case Me.Verb
            Case "BackThis"
                BackThis22()

            Case "StopBackThis"
                StopBackThis()

            Case "BackThisNow"
                BackThisNow()

            Case "UploadIt"

            Case "UploadItAndDelete"

            Case "MoveToSync"
                ' If the sync-folder wizard has not run, its helper executable is started with the
                ' shell "open" verb; a launch failure is swallowed and MoveToSync still runs.
                If inPF.CheckFunctionWizardHadRun("BackupSetting", "MySyncFolder", "") = False Then
                    Dim PathName As String = ""
                    PathName = inPF.WorkFolder
                    Dim wi As New System.Diagnostics.ProcessStartInfo(PathName & "ASUSWSMySyncFolder.exe")
                    Try
                        wi.UseShellExecute = True
                        wi.Verb = "open"
                        System.Diagnostics.Process.Start(wi)
                    Catch ex As Exception

                    End Try
                    wi = Nothing
                End If
                MoveToSync()

            Case "AddExcludeFileList"
                AddExcludeFileList()
            Case "RemoveExcludeFileList"
                RemoveExcludeFileList()

            Case "ShareUriCopy" '分享連結至系統剪貼簿

            Case "SendToBigPacker"
                SendToBigPacker()

            Case Else

        End Select

    End Sub

    Private Sub AddExcludeFileList()
        ' FileInfo.Extension keeps the dot and the case, so "report.PDF" gives ".PDF", which
        ' becomes "pdf" below.
        Dim FileEX As New IO.FileInfo(Me.TargetFiles.GetValue(0))
        Dim fileExtension As String = FileEX.Extension
        FileEX = Nothing

        Dim backupExcludeFileList As String = inPF.Backup_ExcludeFileType
        ' An empty stored list splits into one empty element, so a file with no extension
        ' (fileType "") counts as already present and nothing is added.
        Dim backupExcludeFileList_Arr() As String = backupExcludeFileList.Split(inPF.Backup_ExcludeFileType_SplitChar)
        Dim fileType As String = fileExtension.Replace(".", "").ToLower
        Dim FileTypeExistsAlready As Boolean = False
        ' Only the stored entries need lowercasing here, because fileType is already lowercase.
        For e As Integer = 0 To backupExcludeFileList_Arr.Length - 1
            If fileType = backupExcludeFileList_Arr(e).ToLower Then
                FileTypeExistsAlready = True
            End If
        Next
        If FileTypeExistsAlready = False Then
            ' A separator goes in only if the list does not already end with one, so with
            ' separator S, adding "pdf" to "tmp S bak" gives "tmp S bak S pdf".
            backupExcludeFileList &= IIf(backupExcludeFileList.EndsWith(inPF.Backup_ExcludeFileType_SplitChar), "", inPF.Backup_ExcludeFileType_SplitChar) & fileType
            inPF.Backup_ExcludeFileType = backupExcludeFileList
        End If
    End Sub
    ''' <summary>
    ''' Toggles each path: an existing exclude rule is removed, otherwise an include rule is added.
    ''' Overlay icon and Explorer refresh follow for each path, each in its own Try so one failing
    ''' step does not skip the others. After the loop it shows the popup, sets the sync-folder view
    ''' state, sets the reload flag and then stops the running service, in that order.
    ''' </summary>
    Private Sub BackThis22()

        If Me.TargetFiles.Length > 0 Then
            Dim popAllFileName As String = ""
            Dim popAllFileErrName As String = ""
            Dim specLen As Integer = 50
            For i As Integer = 0 To Me.TargetFiles.Length - 1
                Try
                    If inPF.Backup_IsInExcludeRule(Me.TargetFiles.GetValue(i), False) Then
                        inPF.Backup_DelExcludeRule(Me.TargetFiles.GetValue(i))
                    Else
                        '增加一筆條件
                        inPF.Backup_AddRule(Me.TargetFiles.GetValue(i))
                    End If
                    ' The name is recorded only when the rule call above did not throw, since an
                    ' exception jumps straight to Catch.
                    popAllFileName &= IIf(popAllFileName = "", "", ", ") & inPF.GetNameFromPath(Me.TargetFiles.GetValue(i))
                Catch ex As Exception

                End Try
                Try
                    inPF.MirrorFileOP_AddFolderOverlayIcon(Me.TargetFiles.GetValue(i))
                Catch ex As Exception

                End Try
                Try
                    inPF.Backup_ReflashExplorer(Me.TargetFiles.GetValue(i), True) 'true的話是增加resetbackup，被影響的folder下的byauto backup檔案都會被改寫id新的id(有時刻表相關的部份)
                Catch ex As Exception

                End Try
                Threading.Thread.Sleep(ThreadSleep)
            Next
            ' Names longer than specLen are cut to 50 characters plus "...", so a 62-character
            ' list becomes 53 characters.
            If popAllFileName = "" Then
            Else
                Try
                    '截斷popup的檔案字串
                    If popAllFileName.Length > specLen Then
                        popAllFileName = popAllFileName.Substring(0, specLen)
                        popAllFileName &= "..."
                    End If
                Catch ex As Exception

                End Try
            End If
            ' The same saved-OK wording is shown however many paths failed inside the loop.
            inPF.PopNewPopWindows = inPF.GetWording("FormSetting_MB_SaveOK", True)

            inPF.MySyncFolderP_ShowState = "BackupRule"
            inPF.Backup_DBNeedReload = True
            inPF.KillRunningAWSservice()

        End If


    End Sub
    ''' <summary>
    ''' Every path shares one new GUID task id, so the packer receives them as a single task.
    ''' Existing files and folders are registered the same way and missing paths are skipped. The
    ''' packer executable starts once, and only if at least one path was registered.
    ''' </summary>
    Private Sub SendToBigPacker()
        If Me.TargetFiles.Length > 0 Then
            Dim taskID As String = System.Guid.NewGuid.ToString()
            Dim HasAnyFolder As Boolean = False
            For i As Integer = 0 To Me.TargetFiles.Length - 1
                If Directory.Exists(TargetFiles(i)) Then
                    inPF.BigPacker_SendToPigpacker(taskID, TargetFiles(i))
                    HasAnyFolder = True
                ElseIf File.Exists(TargetFiles(i)) Then
                    inPF.BigPacker_SendToPigpacker(taskID, TargetFiles(i))
                    HasAnyFolder = True
                End If
            Next
            If HasAnyFolder Then
                Dim PathName As String = ""
                PathName = inPF.WorkFolder
                Dim wi As New System.Diagnostics.ProcessStartInfo(PathName & "BriveriaWSBigPacker.exe")
                Try
                    ' The task id is the only argument, after a leading space.
                    wi.Arguments = " " & taskID
                    wi.UseShellExecute = True
                    wi.Verb = "open"
                    System.Diagnostics.Process.Start(wi)
                Catch ex As Exception

                End Try
                wi = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Works on the extension of element 0 only. After editing the stored list it writes it back
    ''' and calls RunBackupService(True); when the type is not found, neither happens.
    ''' </summary>
    Private Sub RemoveExcludeFileList()
        Dim backupExcludeFileList As String = inPF.Backup_ExcludeFileType
        Dim backupExcludeFileList_Arr() As String = backupExcludeFileList.Split(inPF.Backup_ExcludeFileType_SplitChar)
        ' The extension is taken from the last dot, so "a.tar.gz" gives ".gz" and then "gz". A
        ' name with no dot gives an empty extension.
        Dim fileExtension As String = IO.Path.GetExtension(Me.TargetFiles.GetValue(0))
        Dim fileType As String = fileExtension.Replace(".", "").ToLower
        Dim FileTypeExistsAlready As Boolean = False
        For e As Integer = 0 To backupExcludeFileList_Arr.Length - 1
            If fileType = backupExcludeFileList_Arr(e).ToLower Then
                FileTypeExistsAlready = True
            End If
        Next
        If FileTypeExistsAlready = True Then
            ' Removal handles a sole entry and three positions with separator S. Removing "log" from "tmp S bak S
            ' log" trims the trailing "S log". Removing "tmp" from the front drops "tmp S". A
            ' middle "bak" has "S bak S" replaced by a single S.
            If backupExcludeFileList.ToLower = fileType.ToLower Then
                backupExcludeFileList = ""
            ElseIf backupExcludeFileList.EndsWith(inPF.Backup_ExcludeFileType_SplitChar & fileType.ToLower) Then
                backupExcludeFileList = backupExcludeFileList.Substring(0, backupExcludeFileList.Length - (inPF.Backup_ExcludeFileType_SplitChar & fileType.ToLower).Length)
            ElseIf backupExcludeFileList.StartsWith(fileType.ToLower & inPF.Backup_ExcludeFileType_SplitChar) Then
                ' The prefix "type S" has the same length as "S type", so this Substring drops
                ' exactly the leading entry and its separator.
                backupExcludeFileList = backupExcludeFileList.Substring((inPF.Backup_ExcludeFileType_SplitChar & fileType.ToLower).Length)
            Else
                ' Replace removes every middle occurrence, not just the first.
                backupExcludeFileList = backupExcludeFileList.Replace(inPF.Backup_ExcludeFileType_SplitChar & fileType.ToLower & inPF.Backup_ExcludeFileType_SplitChar, inPF.Backup_ExcludeFileType_SplitChar)
            End If
            inPF.Backup_ExcludeFileType = backupExcludeFileList
            inPF.RunBackupService(True)
        End If
    End Sub

    ''' <summary>
    ''' Uses the sync path from the saved state, or inPF.SyncFolderPath when that is blank. It makes
    ''' sure the path ends in a backslash and exists, then copies each path into a time-formatted
    ''' subfolder. Folders go through VBNetXcopy and files through File.Copy; the shown code deletes
    ''' no source.
    ''' </summary>
    Private Sub MoveToSync()

        Dim SyncFolderPath As String = ""
        SyncFolderPath = inPF.MySyncFolderState_MySyncFolderPath
        ' Trim makes a whitespace-only state path count as blank.
        If SyncFolderPath.Trim = "" Then
            SyncFolderPath = inPF.SyncFolderPath
        End If
        If SyncFolderPath.EndsWith("\") = False Then
            SyncFolderPath &= "\"
        End If

        ' A creation failure is swallowed here; later copy failures are logged for each item.
        If IO.Directory.Exists(SyncFolderPath) = False Then
            Try
                IO.Directory.CreateDirectory(SyncFolderPath)
            Catch ex As Exception
            End Try
        End If

        ' The subfolder path is joined to item names by plain concatenation below, so the
        ' backslash is added again.
        SyncFolderPath = inPF.CreateSubUploadFolderInTimeFormat(SyncFolderPath) & "\"

        If Me.TargetFiles.Length > 0 Then
            Dim ErrFile As Boolean = False
            For i As Integer = 0 To Me.TargetFiles.Length - 1
                Dim itemName As String = ""
                Dim moveOK As Boolean = True
                If Directory.Exists(Me.TargetFiles.GetValue(i)) Then
                    Try
                        itemName = inPF.GetNameFromPath(Me.TargetFiles.GetValue(i))
                        ' The destination is the subfolder plus the folder's own name, so
                        ' "D:\Docs" lands as "<subfolder>\Docs".
                        Dim tmpRes As obsaZaDLL.PublicFunction.VBNetXcopyReturn = inPF.VBNetXcopy(Me.TargetFiles.GetValue(i), SyncFolderPath & itemName, True)
                        If tmpRes.CopyOK Then
                        Else
                            moveOK = False
                            ' The log records how many errors VBNetXcopy reported for this folder.
                            inPF.debugLog(obsaZaDLL.PublicFunction.debugType.ErrorMessage, "MoveToSync folder " & Me.TargetFiles.GetValue(i) & " VBNetXcopy failed, error count:" & tmpRes.ErrorMsg.Count)
                            If tmpRes.ErrorMsg.Count > 0 Then
                                For errNum As Integer = 0 To tmpRes.ErrorMsg.Count - 1
                                    ErrFile = True
                                Next
                            End If
                        End If
                    Catch ex As Exception
                        inPF.debugLog(obsaZaDLL.PublicFunction.debugType.ErrorMessage, "MoveToSync folder " & Me.TargetFiles.GetValue(i) & " VBNetXcopy:" & ex.Message)
                        moveOK = False
                    End Try

                ElseIf File.Exists(Me.TargetFiles.GetValue(i)) Then
                    itemName = inPF.GetNameFromPath(Me.TargetFiles.GetValue(i))
                    Try
                        ' File.Copy without overwrite throws if the name already exists; the error
                        ' is logged and the loop goes on to the next path.
                        IO.File.Copy(Me.TargetFiles.GetValue(i), SyncFolderPath & itemName)
                    Catch ex As Exception
                        inPF.debugLog(obsaZaDLL.PublicFunction.debugType.ErrorMessage, "MoveToSync file " & Me.TargetFiles.GetValue(i) & " VBNetXcopy:" & ex.Message)
                        moveOK = False
                    End Try

                Else
                    ' A path that is neither a folder nor a file is only logged.
                    inPF.debugLog(obsaZaDLL.PublicFunction.debugType.ErrorMessage, "MoveToSync fitem not exists " & Me.TargetFiles.GetValue(i))

                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' Stops the running service, calls RunBackupService(True), then requests an immediate backup
    ''' of the whole array. Only the backup request is inside the Try; an exception from the first
    ''' two calls reaches the caller of ExecuteMenu.
    ''' </summary>
    Private Sub BackThisNow()
        inPF.KillRunningAWSservice()
        inPF.RunBackupService(True)
        Try
            If Me.TargetFiles.Length > 0 Then
                inPF.Backup_BackupNow(Me.TargetFiles)
                inPF.PopNewPopWindows = inPF.GetWording("FormSetting_MB_SaveOK", True)
            End If
        Catch ex As Exception
            inPF.debugLog(obsaZaDLL.PublicFunction.debugType.ErrorMessage, "ExecuteRightMenuClass BackThisNow Err:" & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Probes whether a hidden system ".awo" folder can exist next to a file. Returns True if one
    ''' is already there, or if one can be created; a newly created probe is reset to a plain
    ''' directory and deleted. Returns False for a path that is not an existing file, folders
    ''' included, and for any exception outside the inner handlers.
    ''' </summary>
    Private Function CheckAWOAccessRight(ByVal path As String) As Boolean
        CheckAWOAccessRight = True
        Try
            If File.Exists(path) Then
                Dim parentFolderPath As String = inPF.GetParentPathFromPath(path)
                Dim awoFolderPath As String = inPF.Backup_GetRealAWOPath(parentFolderPath, False) & "\.awo"
                Try
                    If IO.Directory.Exists(awoFolderPath) Then
                        CheckAWOAccessRight = True
                    Else
                        Dim di As IO.DirectoryInfo = Nothing
                        Try
                            di = IO.Directory.CreateDirectory(awoFolderPath)
                            di.Attributes = IO.FileAttributes.Directory Or IO.FileAttributes.Hidden Or IO.FileAttributes.System
                        Catch ex As Exception
                            CheckAWOAccessRight = False
                        End Try
                        ' If CreateDirectory worked but setting the attributes threw, the False
                        ' set in that Catch is replaced by True here, because the folder exists.
                        If IO.Directory.Exists(awoFolderPath) Then
                            CheckAWOAccessRight = True
                            Try
                                ' di is Nothing if CreateDirectory threw but the folder exists
                                ' anyway; the resulting exception is caught here.
                                di.Attributes = IO.FileAttributes.Directory
                            Catch ex As Exception

                            End Try
                            Try
                                IO.Directory.Delete(awoFolderPath)
                            Catch ex As Exception

                            End Try
                        Else
                            CheckAWOAccessRight = False
                        End If

                    End If


                Catch ex As Exception
                    CheckAWOAccessRight = False
                End Try
            Else
                CheckAWOAccessRight = False
            End If
        Catch ex As Exception
            CheckAWOAccessRight = False
        End Try
        Return CheckAWOAccessRight
    End Function

    ''' <summary>
    ''' Leaves at once only when backup is disabled and HadShowNS is True. Otherwise it starts the
    ''' service, changes rules only for paths on listed local disks, enables backup and passes the
    ''' changed names on for the popup.
    ''' </summary>
    Private Sub BackThis(ByVal HadShowNS As Boolean)
        Dim popAllFileName As String = ""
        Dim popAllFileErrName As String = ""
        Dim specLen As Integer = 50

        If inPF.Backup_Enable = False Then
            If HadShowNS = True Then
                Exit Sub
            End If
        End If
        inPF.RunBackupService(True)
        Dim HaveSomeThingToShownLocalDiskList As ArrayList = inPF.Backup_LocalDisk

        If Me.TargetFiles.Length > 0 Then
            For i As Integer = 0 To Me.TargetFiles.Length - 1
                Try
                    Dim isInExcludeRuleThing As Boolean = False
                    ' An existing exclude rule is removed whatever disk the path is on;
                    ' isInExcludeRuleThing keeps the name from being added twice below.
                    If inPF.Backup_IsInExcludeRule(Me.TargetFiles.GetValue(i), False) Then
                        inPF.Backup_DelExcludeRule(Me.TargetFiles.GetValue(i))
                        popAllFileName &= IIf(popAllFileName = "", "", ", ") & inPF.GetNameFromPath(Me.TargetFiles.GetValue(i))
                        isInExcludeRuleThing = True
                    End If

                    ' The first path segment, lowercased, must be in Backup_LocalDisk, so
                    ' "C:\Data\a.txt" is checked as "c:".
                    If HaveSomeThingToShownLocalDiskList.Contains(Trim(Me.TargetFiles.GetValue(i) & "").ToLower.Split("\").GetValue(0)) Then
                        If inPF.Backup_IsExcludeFileList(Me.TargetFiles.GetValue(i)) Then
                            '不改變Item List的Objects
                        Else
                            If inPF.Backup_IsInExcludeRule(Me.TargetFiles.GetValue(i), False) Then
                                inPF.Backup_DelExcludeRule(Me.TargetFiles.GetValue(i))
                                If isInExcludeRuleThing = False Then
                                    popAllFileName &= IIf(popAllFileName = "", "", ", ") & inPF.GetNameFromPath(Me.TargetFiles.GetValue(i))
                                End If
                            Else
                                '增加一筆條件
                                inPF.Backup_AddRule(Me.TargetFiles.GetValue(i))
                                If isInExcludeRuleThing = False Then
                                    popAllFileName &= IIf(popAllFileName = "", "", ", ") & inPF.GetNameFromPath(Me.TargetFiles.GetValue(i))
                                End If

                            End If

                        End If

                    End If

                    ' The pause is inside the Try, so a path whose rule step throws gets no pause.
                    Threading.Thread.Sleep(ThreadSleep)
                Catch ex As Exception

                End Try
            Next
        End If

        If popAllFileName = "" Then
        Else
            '截斷popup的檔案字串
            If popAllFileName.Length > specLen Then
                popAllFileName = popAllFileName.Substring(0, specLen)
                popAllFileName &= "..."
            End If
        End If
        ' Backup is switched on after the loop even when no path changed.
        inPF.Backup_Enable = True 'ZW-423

        ' Empty when nothing changed; otherwise the truncated, comma-joined names.
        inPF.Backup_PopSetBackupItem = popAllFileName  'ZW-208
        inPF.Backup_DBNeedReload = True
        inPF.KillRunningAWSservice()

        Dim picItemAndFileName As String = Now.Ticks
    End Sub

    ''' <summary>
    ''' If the backup wizard has not run, its executable is started and the routine returns without
    ''' touching any rule. Otherwise each path's rule is dropped or turned into an exclude rule and
    ''' its sub-item icons are cleared. Then it sets the reload flag, stops the service, clears each
    ''' overlay icon, waits two seconds and refreshes Explorer.
    ''' </summary>
    Private Sub StopBackThis()

        If inPF.CheckFunctionWizardHadRun("BackupSetting", "Backup", "") = False Then
            Dim PathName As String = ""
            PathName = inPF.WorkFolder
            Dim wi As New System.Diagnostics.ProcessStartInfo(PathName & "ASUSWSBackup.exe")
            Try
                wi.UseShellExecute = True
                wi.Verb = "open"
                System.Diagnostics.Process.Start(wi)
            Catch ex As Exception

            End Try
            wi = Nothing
            Exit Sub
        End If

        Dim popAllFileName As String = ""
        Dim popAllFileErrName As String = ""

        If Me.TargetFiles.Length > 0 Then
            For i As Integer = 0 To Me.TargetFiles.Length - 1
                Try
                    ' Here the pause comes before each rule change, not after it as in BackThis22.
                    Threading.Thread.Sleep(ThreadSleep)
                    inPF.Backup_DelRuleOrAddToExcludeRule(Me.TargetFiles.GetValue(i))
                    inPF.Backup_ClearAllSubOIconAWO(Me.TargetFiles.GetValue(i), False)
                    popAllFileName &= IIf(popAllFileName = "", "", ", ") & inPF.GetNameFromPath(Me.TargetFiles.GetValue(i))
                Catch ex As Exception

                End Try
            Next
            inPF.PopNewPopWindows = inPF.GetWording("FormSetting_MB_SaveOK", True)
        End If

        inPF.Backup_DBNeedReload = True
        inPF.KillRunningAWSservice()

        'ZW-303 通知 shell extension，回到 idle (移除圖示)
        If Me.TargetFiles.Length > 0 Then
            For i As Integer = 0 To Me.TargetFiles.Length - 1
                ' This loop is outside any Try, so an exception here skips the pause and the
                ' refresh below.
                inPF.MirrorFileOP_ClearFolderOverlayIcon(Me.TargetFiles.GetValue(i))
            Next
        End If

        ' The refresh runs only after this fixed 2000 ms pause, once every overlay icon has been
        ' cleared.
        Threading.Thread.Sleep(2000)
        inPF.Backup_ReflashExplorer("", True) 'ZW-303 回到 idle (移除圖示)

    End Sub


End Class
