Imports LogicNP.EZShellExtensions
Imports obsaZaDLL
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Web

Namespace FileSystemBrowser.BackupContextMenuExtension
    ' --------------------------------------
    ' File System Browser Class Declaration.
    ' --------------------------------------
    <Guid("B1B96B20-DA1D-4A3C-92C1-7229B32F2326")> _
    <CLSCompliant(False)> _
    <ComVisible(True)> _
    <TargetExtensionAttribute("AllFileSystemObjects", False)> _
    Public Class BackupContextMenuExtension
        Inherits ContextMenuExtension
        ''' <summary>
        ''' Shared by every instance of the extension and kept index-aligned with PF: slot i holds
        ''' ServerAPI.GetServerAPI(PF(i), False, ""). Menu items carry that same i in their Tag, so
        ''' OnExecuteMenuItem can pick both PF(PF_i) and ServerAPI1(PF_i). Because the field is
        ''' Shared, a rebuild in one instance replaces the array that all instances see.
        ''' </summary>
        Friend Shared ServerAPI1() As ServerAPI
        ''' <summary>
        ''' Holds only the most recently started worker from OnExecuteMenuItem; starting a new one
        ''' overwrites the reference without waiting on the previous thread.
        ''' </summary>
        Private EMI_Thread As Threading.Thread
        ' -----------------------------------
        ' Constructor and Menu Initialization
        ' -----------------------------------
        Public Sub New()
            ' NewPublicFunction runs before PF is read below; any exception it raises is
            ' swallowed, so construction never fails here and the next block works with whatever
            ' PF holds.
            Try
                NewPublicFunction()
            Catch ex As Exception

            End Try
            Try
                ' The array is sized to match PF exactly, one ServerAPI per PF entry; if
                ' GetServerAPI throws for entry i, that slot and the later ones stay Nothing and
                ' the error is ignored.
                ReDim ServerAPI1(PF.Length - 1)
                For i As Integer = 0 To PF.Length - 1
                    ServerAPI1(i) = ServerAPI.GetServerAPI(PF(i), False, "")

                Next
            Catch ex As Exception

            End Try
        End Sub
        ' -------------------------
        ' Context Menu Initializing
        ' -------------------------
        Protected Overrides Function OnInitialize() As Boolean
            ' -----------------
            ' Initializing Done
            ' -----------------
            Return True
        End Function

        ' --------------------------------
        ' Context Menu Items Initializing
        ' --------------------------------
        Protected Overrides Sub OnGetMenuItems(ByVal e As GetMenuitemsEventArgs)

            Dim PCLocked As Boolean
            ' Holds the rule classification of the first target path for the PF entry being built;
            ' it is reset at the start of each entry's items and read by every later branch that
            ' chooses which items to add.
            Dim Backup_ExcludeRule_Rtype As obsaZaDLL.PublicFunction.RuleType
            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            Dim msg As String
            If TargetFiles.Length >= 0 Then
                ' Any selected item whose lowercased path ends with one of these three names
                ' suppresses the whole menu, because Return leaves before any item is added; the
                ' leading backslash means "C:\Windows\System32\mmc.exe" matches while a file named
                ' "xmmc.exe" does not.
                For Each msg In TargetFiles

                    If msg.ToLower.EndsWith("\mmc.exe") = True Then
                        Return
                    End If
                    If msg.ToLower.EndsWith("\computer management.lnk") = True Then
                        Return
                    End If
                    If msg.ToLower.EndsWith("\compmgmt.msc") = True Then
                        Return
                    End If
                    ' The flag test sits inside the loop, so it only takes effect when at least
                    ' one target exists; CInt turns e.Flags into an integer for the comparison
                    ' against 2048 and 2050.
                    If CInt(e.Flags) = 2048 Or CInt(e.Flags) = 2050 Then
                        Return
                    End If
                Next
            End If


            ' Starting at 0 keeps the exclude-list items at the end of each entry hidden until a
            ' Package_maxbackuppc value above 0 has been read.
            Dim PckMAXPC As Integer

            PckMAXPC = 0
            ' NewPublicFunction is called again on every menu build, before PF is walked, with
            ' errors ignored as in the constructor.
            Try
                NewPublicFunction()
            Catch ex As Exception

            End Try
            Try
                ' Only slot 0 is tested: when it is Nothing, the whole ServerAPI1 array is rebuilt
                ' to PF.Length entries from the current PF, the same way the constructor builds
                ' it.
                If IsNothing(ServerAPI1(0)) = True Then
                    ReDim ServerAPI1(PF.Length - 1)
                    For i = 0 To PF.Length - 1
                        ServerAPI1(i) = ServerAPI.GetServerAPI(PF(i), False, "")

                    Next
                End If
            Catch ex As Exception

            End Try

            Dim PCID As String
            Try

            Catch ex As Exception

            End Try
            ' Each PF entry gets its own top-level menu item; entries with an empty gateway URL,
            ' USERID or password are skipped with Continue For. If reading those values throws,
            ' the catch swallows the error and the entry is still processed.
            For i = 0 To PF.Length - 1
                Try
                    If PF(i).RegkeyServiceGatewayURL = "" Then Continue For
                    If PF(i).USERID = "" Then Continue For
                    If PF(i).userPassword = "" Then Continue For
                Catch ex As Exception

                End Try

                ' PCID is reset for each entry so the previous entry's value never carries over;
                ' if the derivation below fails, it holds the raw USERID from the first
                ' assignment.
                PCID = ""
                Try
                    PCID = PF(i).USERID

                    ' The part after the first ":" of USERID goes through ObsazaAES_StringDecrypt
                    ' with GetPC_ID, and the result goes through it once more with an empty second
                    ' argument; for USERID "u:abc" the first input is "abc". A USERID without ":"
                    ' makes GetValue(1) throw, so PCID keeps the raw USERID. The result names the
                    ' config files below and is tested for a leading "@@".
                    PCID = PF(i).ObsazaAES_StringDecrypt(PF(i).ObsazaAES_StringDecrypt(PCID.Split(CChar(":")).GetValue(1), PF(i).GetPC_ID), "")
                Catch ex As Exception

                End Try

                ' isChecked starts True and is only ever cleared, so one unsuitable target among
                ' several hides this entry's menu; with no targets, the checks are skipped by
                ' jumping to the label.
                Dim isChecked As Boolean = True
                Try
                    If TargetFiles.Length <= 0 Then
                        isChecked = False
                        GoTo notvirus
                    End If

                    Try


                        ' Each target is classified: an existing file passes unless its name ends
                        ' in ".lnk", an existing directory passes unless it is a drive root or a
                        ' UNC path, and a path that is neither clears the flag in both of its
                        ' branches.
                        For k = 0 To TargetFiles.Length - 1

                            ' TargetFiles.GetValue(k) and TargetFiles(k) read the same entry; the
                            ' file test runs first, so a path that exists as a file is never
                            ' treated as a directory.
                            If File.Exists(CStr(TargetFiles.GetValue(k))) = True Then
                                ' Shortcuts are caught by a trimmed, lowercased name check, so
                                ' "Report.LNK " is rejected too.
                                If TargetFiles(k).Trim.ToLower.EndsWith(".lnk") Then
                                    isChecked = False
                                Else
                                    Dim targetfile = New FileInfo(CStr(TargetFiles.GetValue(k)))
                                    If targetfile.Extension.ToLower = "lnk" Then
                                        isChecked = False
                                    End If


                                    targetfile = Nothing
                                End If
                            ElseIf Directory.Exists(CStr(TargetFiles.GetValue(k))) Then
                                Dim targetDirectoryInfo As New DirectoryInfo(CStr(TargetFiles.GetValue(k)))
                                ' Removing every ":" and "\" leaves one character only for a bare
                                ' drive root: "C:\" becomes "C" (length 1) and is rejected, while
                                ' "C:\Data" becomes "CData" and passes. A path beginning with "\\"
                                ' is rejected by the next test.
                                If targetDirectoryInfo.FullName.Replace(":", "").Replace("\", "").Length = 1 Then
                                    isChecked = False
                                ElseIf targetDirectoryInfo.FullName.StartsWith("\\") = True Then
                                    isChecked = False
                                End If

                                targetDirectoryInfo = Nothing
                            Else
                                ' This branch covers a path that exists neither as a file nor as a
                                ' directory on disk; the flag is cleared whether or not the path
                                ' contains "?".
                                Dim targetpath As String = ""
                                targetpath = CStr(TargetFiles.GetValue(k))
                                If targetpath.IndexOf("?") >= 0 Then
                                    isChecked = False

                                Else
                                    isChecked = False
                                End If

                            End If
                        Next

                    Catch ex As Exception
                        isChecked = False
                    End Try
                Catch ex As Exception
                    isChecked = False

                End Try
notvirus:
                ' Items are added only when every target passed the checks above and PCID does not
                ' begin with "@@". IndexOf returns 0 only for a leading match, so "a@@b" (IndexOf
                ' gives 1) still passes.
                If (isChecked = True) Then
                    If PCID.IndexOf("@@") <> 0 Then
                        '_________________________________________
                        ' Check this computer has lock or not
                        '_________________________________________
                        Try

                            ' PC226 sets PCLocked; when it is True, the backup items added below
                            ' are shown disabled rather than hidden.
                            PCLocked = PF(i).PC226
                        Catch ex As Exception

                        End Try
                        Dim item As ShellMenuItem
                        item = Nothing
                        '____________________________________________________
                        ' Have Sharing Right to show Sharing Menu's Flag
                        '____________________________________________________
                        Dim HasShare As Boolean = False

                        Dim GTW As String
                        Try

                            ' WorkFolder is the fallback base for icons and is joined directly
                            ' with "ICON\logo.ico", so it must end with a backslash for that path
                            ' to resolve.
                            GTW = PF(i).WorkFolder

                            '_________________________________________________
                            ' Find This Enumerating the End File Menu
                            '_________________________________________________
                            Dim ChkMenuItem As ShellMenuItem
                            ' ThisMenuEndPos stays -1 unless the search below finds the new top
                            ' item; it is the index later passed to RemoveItem when the submenu
                            ' ends up empty.
                            Dim ThisMenuEndPos As Integer = -1

                            ' A separator is appended only when the host menu's last item is not
                            ' already one, so this entry's item is set apart from the host items
                            ' without doubling separators.
                            If Not (e.Menu.Getitem(e.Menu.ItemCount - 1).Separator) Then
                                e.Menu.AddItem("").Separator = True

                            End If
                            ' The same wording string is passed for all three arguments of
                            ' AddItem; this item is the parent of the entry's submenu.
                            Dim ThisMenuItem As ShellMenuItem = e.Menu.AddItem(PF(i).GetWording("EeeStorageNewName", True), PF(i).GetWording("EeeStorageNewName", True), PF(i).GetWording("EeeStorageNewName", True))
                            ' Scans the menu by reference identity (Is) to learn the index of the
                            ' item just added; an exception from Getitem at any index is ignored
                            ' and the scan goes on.
                            For j = 0 To e.Menu.ItemCount

                                Try
                                    ChkMenuItem = CType(e.Menu.Getitem(j), ShellMenuItem)
                                    If ChkMenuItem Is ThisMenuItem Then
                                        ThisMenuEndPos = j

                                        Exit For
                                    End If
                                Catch

                                End Try
                            Next
                            ' Tag carries the PF index; OnExecuteMenuItem reads it back with
                            ' CInt(e.MenuItem.Tag) to select PF(PF_i) and ServerAPI1(PF_i). Every
                            ' submenu item below gets the same Tag for the same reason.
                            ThisMenuItem.Tag = i
                            '______________________________________
                            ' add Right Menu Seperator for Windows
                            '______________________________________
                            If e.ReservedMenuItemCount > 0 Then
                                ' When the host reports reserved items, a separator follows this
                                ' entry's item so those items are kept apart from it.
                                e.Menu.AddItem("").Separator = True
                            End If
                            Try
                                ' The icon comes from App_Title.ico under PicResxPath when that
                                ' file exists, otherwise from logo.ico under WorkFolder; a missing
                                ' or unreadable file only leaves the item without a bitmap,
                                ' because the exception is swallowed.
                                If File.Exists(PF(i).PicResxPath & "App_Title.ico") = True Then
                                    ThisMenuItem.SetBitmap(New Bitmap(PF(i).PicResxPath & "App_Title.ico"))
                                Else

                                    ThisMenuItem.SetBitmap(New Bitmap(GTW & "ICON\logo.ico"))
                                End If

                            Catch
                            End Try

                            ' Marks the item as a submenu parent so the items added below go into
                            ' ThisMenuItem.SubMenu.
                            ThisMenuItem.HasSubMenu = True

                            ' With Rem_ID_PWD set, the icon is chosen again: App_Title.ico wins
                            ' when present, otherwise the fallback depends on the Windows major
                            ' version, with 6 or higher using logo.ico and lower versions using
                            ' MenuIcon.ico.
                            If PF(i).Rem_ID_PWD = True Then
                                Dim ThisSubMenuItem As ShellMenuItem = Nothing

                                Try
                                    If File.Exists(PF(i).PicResxPath & "App_Title.ico") = True Then


                                        If System.Environment.OSVersion.Version.Major >= 6 Then
                                            ThisMenuItem.SetBitmap(New Bitmap(PF(i).PicResxPath & "App_Title.ico"))
                                        Else
                                            ThisMenuItem.SetBitmap(New Bitmap(PF(i).PicResxPath & "App_Title.ico"))
                                        End If
                                    Else
                                        If System.Environment.OSVersion.Version.Major >= 6 Then
                                            ThisMenuItem.SetBitmap(New Bitmap(GTW & "ICON\logo.ico"))
                                        Else
                                            ThisMenuItem.SetBitmap(New Bitmap(GTW & "ICON\MenuIcon.ico"))
                                        End If
                                    End If

                                Catch
                                End Try

                                If PCLocked = True AndAlso ThisSubMenuItem IsNot Nothing Then
                                    ThisSubMenuItem.Enabled = False
                                End If
                            End If

                            Dim TargetPath As String
                            ' TargetPath is derived from the first target only, through
                            ' GetParentPathFromPath; it locates the folder config file and is
                            ' compared with that file's PATHKEY value.
                            TargetPath = PF(i).GetParentPathFromPath(CStr(TargetFiles.GetValue((0))))
                            Dim jWebrelayExist As Boolean = False
                            Dim jFolderID As String = ""
                            Dim FileTypeExcluded As Boolean = False
                            ' Cleared for every entry so a rule computed for the previous PF entry
                            ' never decides this entry's items when CheckPathRuleType is not
                            ' called, as happens with several targets or a path that is not local
                            ' or USB.
                            Backup_ExcludeRule_Rtype = Nothing
                            ' Exclusion by extension is only evaluated for a single selected file
                            ' that exists.
                            If TargetFiles.Length = 1 AndAlso File.Exists(CStr(TargetFiles.GetValue(0))) Then

                                Dim AllExcludeFileType As String = PF(i).Backup_ExcludeFileType
                                ' CChar keeps only the first character of
                                ' Backup_ExcludeFileType_SplitChar as the separator; with the list
                                ' "tmp;bak" and ";", the parts are "tmp" and "bak".
                                Dim SArray() As String = AllExcludeFileType.Split(CChar(PF(i).Backup_ExcludeFileType_SplitChar))

                                Dim TargetFileExtFile As String = ""
                                Dim TargetFileExtensionInfo = New FileInfo(CStr(TargetFiles.GetValue((0))))
                                TargetFileExtFile = TargetFileExtensionInfo.Extension
                                TargetFileExtensionInfo = Nothing
                                ' FileInfo.Extension includes the dot and may be empty; after
                                ' removing dots, lowercasing and trimming, "Report.TMP" yields
                                ' "tmp", which matches the list above and sets FileTypeExcluded.
                                Dim TargetFileExt As String = TargetFileExtFile.Replace(".", "").ToLower.Trim
                                For s = 0 To SArray.Length - 1
                                    ' List entries are lowercased but not trimmed, so " bak" with
                                    ' a leading space never matches; a file without an extension
                                    ' is never counted as excluded because of the Length > 0 test.
                                    If TargetFileExt = SArray(s).ToLower = True And TargetFileExt.Length > 0 Then
                                        FileTypeExcluded = True

                                    End If
                                Next
                            End If

                            ' The share, version, priority-sync and backup items are only
                            ' considered when PF(i) judges the first target to be on a local or
                            ' USB disk.
                            If PF(i).Backup_IsLocalDiskPath(TargetFiles(0)) = True Or PF(i).Backup_IsUSBDiskPath(TargetFiles(0)) = True Then
                                If TargetFiles.Length = 1 Then
                                    ' CheckPathRuleType is only called for a single target.
                                    Backup_ExcludeRule_Rtype = PF(i).CheckPathRuleType(CStr(TargetFiles.GetValue(0)))
                                    Try

                                        Dim CFG_ININAME As String = ""
                                        Try
                                            If Backup_ExcludeRule_Rtype.isSync = True Then
                                                ' The config file sits in a ".awo" folder under the
                                                ' path that Backup_GetRealAWOPath returns for
                                                ' TargetPath, and its name is built from PCID: if
                                                ' that path is "D:\Work" and PCID is "P1", the file
                                                ' is "D:\Work\.awo\P1_-10000_info.eeesync". A
                                                ' failure leaves CFG_ININAME empty, and File.Exists
                                                ' then returns False.
                                                CFG_ININAME = PF(i).Backup_GetRealAWOPath(TargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                                            Else
                                                CFG_ININAME = PF(i).Backup_GetRealAWOPath(TargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                                            End If

                                        Catch
                                        End Try

                                        ' Without this config file, jWebrelayExist stays False and
                                        ' no share item is offered.
                                        If File.Exists(CFG_ININAME) = True Then

                                            Dim syncpath As String = ""
                                            Try
                                                ' The PATHKEY value must equal TargetPath for the
                                                ' IDs in this file to be used; the trailing i passes
                                                ' the PF index to GetPrivateProfileString, and a
                                                ' failed read leaves syncpath empty.
                                                syncpath = GetPrivateProfileString("PATHKEY", "PATHKEY", "", (CFG_ININAME), i)
                                            Catch

                                            End Try

                                            ' Adding a trailing backslash lets the test below
                                            ' accept TargetPath with or without one: syncpath
                                            ' "D:\Work" becomes "D:\Work\", which equals "D:\Work"
                                            ' & "\"; for a root TargetPath "D:\", syncpath "D:\"
                                            ' equals it directly.
                                            If Not syncpath.EndsWith("\") Then
                                                syncpath = syncpath & "\"
                                            End If
                                            ' The comparison is case-insensitive, using lowercase
                                            ' in the current culture; the FILE_ID or FOLDER_ID
                                            ' entry keyed by the target's name is read only when
                                            ' the config describes the target's own parent folder.
                                            If syncpath.ToLower(System.Globalization.CultureInfo.CurrentCulture) = TargetPath.ToLower(System.Globalization.CultureInfo.CurrentCulture) & "\" Or syncpath.ToLower(System.Globalization.CultureInfo.CurrentCulture) = TargetPath.ToLower(System.Globalization.CultureInfo.CurrentCulture) Then
                                                If File.Exists(CStr(TargetFiles.GetValue((0)))) Then
                                                    jFolderID = GetPrivateProfileString("FILE_ID", PF(i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, i)
                                                ElseIf Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then


                                                    jFolderID = GetPrivateProfileString("FOLDER_ID", PF(i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, i)
                                                End If
                                                ' The share item needs a positive numeric ID: "42"
                                                ' sets jWebrelayExist, while "0", "" or "abc" leave
                                                ' it False. IsNumeric guards the CLng conversion
                                                ' against text.
                                                If IsNumeric(jFolderID.Trim) AndAlso CLng(jFolderID.Trim) > 0 Then
                                                    jWebrelayExist = True
                                                End If
                                            End If
                                        End If


                                    Catch
                                    End Try

                                    ' Sharing requires PackageCanShare and, for a private client,
                                    ' GetPrivateClientShareEnable as well.
                                    If (PF(i).IsPrivateClient = False Or (PF(i).IsPrivateClient = True And PF(i).GetPrivateClientShareEnable = True)) AndAlso PF(i).PackageCanShare = True Then

                                        ' The share item appears only when all of these hold: the
                                        ' path is a personal backup or sync path (not team or
                                        ' business), PCID does not start with "@@", the config
                                        ' gave a positive server ID, and
                                        ' Collaboration_IsUnderCollaboratino reports the target as
                                        ' outside collaboration.
                                        If ((Backup_ExcludeRule_Rtype.isBackup = True Or Backup_ExcludeRule_Rtype.isSync = True) And Backup_ExcludeRule_Rtype.isTeam = False And Backup_ExcludeRule_Rtype.isBusiness = False) AndAlso PCID.IndexOf("@@") <> 0 AndAlso (jWebrelayExist = True And PF(i).Collaboration_IsUnderCollaboratino(CStr(TargetFiles.GetValue(0))) = False) Then
                                            ' The share item's verb is ShareUriCopy, which
                                            ' OnExecuteMenuItem turns into opening the item's info
                                            ' page in a browser.
                                            Dim ThisSubMenuItem As ShellMenuItem = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("FileSystem_Menu_ShareStart", True), "ShareUriCopy", PF(i).GetWording("FileSystem_Menu_ShareStart", True))
                                            ThisSubMenuItem.Tag = i

                                            ' HasShare makes the next group of items add a
                                            ' separator first; whichever group adds it clears the
                                            ' flag, so at most one separator follows the share
                                            ' item.
                                            HasShare = True
                                        End If
                                    End If

                                    Try

                                        ' The version-history item is only built for a single
                                        ' target when GetPrivateClientShowGetOldVersion allows it.
                                        ' It needs the file's FILE_ID, and the parent folder's
                                        ' FOLDER_ID travels with it in the verb.
                                        If PF(i).GetPrivateClientShowGetOldVersion = True AndAlso TargetFiles.Length = 1 Then
                                            Dim FileID As String = ""
                                            Dim subFolderID As String = ""
                                            Dim FileHeadversionID As String = "1"
                                            Try

                                                Dim CFG_ININAME As String = ""
                                                If Backup_ExcludeRule_Rtype.isSync = True Then
                                                    CFG_ININAME = PF(i).Backup_GetRealAWOPath(TargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                                                Else
                                                    CFG_ININAME = PF(i).Backup_GetRealAWOPath(TargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                                                End If

                                                If File.Exists(CFG_ININAME) = True Then

                                                    Dim syncpath As String

                                                    syncpath = GetPrivateProfileString("PATHKEY", "PATHKEY", "", (CFG_ININAME), i)

                                                    If Not syncpath.EndsWith("\") Then
                                                        syncpath = syncpath & "\"
                                                    End If

                                                    ' The parent folder's ID is looked up by the
                                                    ' folder's own name. When this folder's config has
                                                    ' no such entry, the same key is read from the
                                                    ' config of TargetPath's own parent.
                                                    subFolderID = GetPrivateProfileString("FOLDER_ID", PF(i).GetNameFromPath(TargetPath), "", CFG_ININAME, i)
                                                    If subFolderID = "" Then

                                                        Dim TargetFolderTargetPath As String = PF(i).GetParentPathFromPath(TargetPath)
                                                        Dim CFG_ININAMEFolder As String = ""
                                                        If Backup_ExcludeRule_Rtype.isSync = True Then
                                                            CFG_ININAMEFolder = PF(i).Backup_GetRealAWOPath(TargetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                                                        Else
                                                            CFG_ININAMEFolder = PF(i).Backup_GetRealAWOPath(TargetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                                                        End If
                                                        subFolderID = GetPrivateProfileString("FOLDER_ID", PF(i).GetNameFromPath(TargetPath), "", CFG_ININAMEFolder, i)
                                                    End If


                                                    ' FILE_ID and FILE_HEADVERSION are read only when
                                                    ' the config's PATHKEY matches TargetPath and the
                                                    ' target is an existing file, so directories never
                                                    ' get a version item.
                                                    If (syncpath.ToLower = TargetPath.ToLower & "\" Or syncpath.ToLower = TargetPath.ToLower) AndAlso File.Exists(CStr(TargetFiles.GetValue((0)))) = True Then

                                                        FileID = GetPrivateProfileString("FILE_ID", PF(i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, i)
                                                        FileHeadversionID = GetPrivateProfileString("FILE_HEADVERSION", PF(i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, i)
                                                    End If


                                                End If


                                            Catch

                                            End Try

                                            ' The item is added only when a FILE_ID was found; an
                                            ' unreadable config just leaves FileID empty and the
                                            ' menu unchanged.
                                            If String.IsNullOrEmpty(FileID) = False Then
                                                ' The IDs travel inside the verb as
                                                ' "ViewOldVersion:<FileID>:<subFolderID>" and are
                                                ' split on ":" in OnExecuteMenuItem, so neither ID
                                                ' may contain ":"; an empty subFolderID still leaves
                                                ' the third field present.
                                                Dim ThisSubMenuItem As ShellMenuItem = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("version_history", True), "ViewOldVersion" & ":" & FileID & ":" & subFolderID, PF(i).GetWording("earlyversion", True))
                                                ThisSubMenuItem.Tag = i
                                            End If

                                        End If

                                    Catch
                                    End Try

                                    '--------------------------------
                                    ' Priority sync
                                    '--------------------------------
                                    If Backup_ExcludeRule_Rtype.isSync = True And File.Exists(CStr(TargetFiles.GetValue((0)))) = True And Backup_ExcludeRule_Rtype.isBackup = False And jWebrelayExist = False Then
                                        ' Priority sync is offered for an existing file under a
                                        ' sync-only rule that has no positive server ID from the
                                        ' config; its verb, SyncFirst, runs Backup_BackupNow on
                                        ' all targets.
                                        Dim ThisSubMenuItem As ShellMenuItem = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("FileSysterm_Mewnu_PrioritySync", True), "SyncFirst", PF(i).GetWording("FileSysterm_Mewnu_PrioritySync", True))
                                        ThisSubMenuItem.Tag = i
                                    End If
                                    '--------------------------------
                                    ' Check Package MAXPC Deveice depent on
                                    '--------------------------------
                                    Try
                                        ' The package's backup-PC limit is read for each entry
                                        ' from the ServerAPI at the same index; if the read fails,
                                        ' PckMAXPC keeps its earlier value.
                                        PckMAXPC = CInt(ServerAPI1(i).Package_maxbackuppc)
                                    Catch
                                    End Try

                                    ' Backup toggles appear only after CheckFunctionWizardHadRun
                                    ' reports the BackupSetting wizard as run.
                                    If PF(i).CheckFunctionWizardHadRun("BackupSetting", "Backup", "") = True Then


                                        ' Under a backup-only rule, the choice depends on
                                        ' Backup_IsInExcludeRule: True offers BackThis, while
                                        ' False offers StopBackThis plus BackThisNow unless the
                                        ' extension is excluded. When PCLocked is True, each added
                                        ' item is disabled.
                                        If Backup_ExcludeRule_Rtype.isBackup = True And Backup_ExcludeRule_Rtype.isSync = False Then
                                            If HasShare = True Then
                                                Dim newThisSubMenuItem As ShellMenuItem = ThisMenuItem.SubMenu.AddItem("")
                                                newThisSubMenuItem.Separator = True
                                                HasShare = False
                                            End If
                                            If (PF(i).Backup_IsInExcludeRule(CStr(TargetFiles.GetValue((0))), False) = True) Then
                                                item = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("BackupContentmenu_BackThis", True), "BackThis", PF(i).GetWording("BackupContentmenu_BackThis", True))
                                                item.Tag = i
                                                If PCLocked = True Then
                                                    item.Enabled = False
                                                End If
                                            Else
                                                item = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("BackupContentmenu_StopBackThis", True), "StopBackThis", PF(i).GetWording("BackupContentmenu_StopBackThis", True))
                                                item.Tag = i
                                                If PCLocked = True Then
                                                    item.Enabled = False
                                                End If
                                                If FileTypeExcluded = False Then
                                                    item = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("BackupContentmenu_BackThisNow", True), "BackThisNow", PF(i).GetWording("BackupContentmenu_BackThisNow", True))
                                                    item.Tag = i
                                                    If PCLocked = True Then
                                                        item.Enabled = False
                                                    End If
                                                End If
                                            End If
                                            ' A first target of three characters or fewer, such as
                                            ' "D:\", disables the item most recently added in this
                                            ' branch.
                                            If TargetFiles(0).Length <= 3 Then
                                                item.Enabled = False
                                            End If
                                        Else
                                            ' Otherwise, for a path not under a sync rule,
                                            ' BackThis is offered unless the file type is
                                            ' excluded, after the share separator if one is
                                            ' pending.
                                            If Backup_ExcludeRule_Rtype.isSync = False Then
                                                If HasShare = True Then
                                                    Dim newThisSubMenuItem As ShellMenuItem = ThisMenuItem.SubMenu.AddItem("")
                                                    newThisSubMenuItem.Separator = True
                                                    HasShare = False
                                                End If
                                                If FileTypeExcluded = False Then
                                                    item = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("BackupContentmenu_BackThis", True), "BackThis", PF(i).GetWording("BackupContentmenu_BackThis", True))
                                                    item.Tag = i
                                                    If PCLocked = True Then
                                                        item.Enabled = False
                                                    End If
                                                    ' This is the same short-path rule as in the
                                                    ' backup-only branch: a root such as "C:\" disables
                                                    ' BackThis.
                                                    If TargetFiles(0).Length <= 3 Then
                                                        item.Enabled = False
                                                    End If
                                                End If
                                            End If

                                        End If

                                    End If
                                End If
                            End If
                            ' Paths under a sync rule get no MoveToSync item; every other path
                            ' gets one, after the share separator if one is pending.
                            If (Backup_ExcludeRule_Rtype.isSync = True) Then
                                '--------------------------------
                                ' Nomore add another Sync RULE from Sync folder.
                                '--------------------------------
                            Else
                                If HasShare = True Then
                                    Dim newThisSubMenuItem As ShellMenuItem = ThisMenuItem.SubMenu.AddItem("")
                                    newThisSubMenuItem.Separator = True
                                    HasShare = False
                                End If
                                ' MoveToSync does no work of its own in OnExecuteMenuItem; its
                                ' verb is handed to the ExecuteRightMenuClass worker.
                                item = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("FileSystem_Menu_CopyToSync", True), "MoveToSync", PF(i).GetWording("FileSystem_Menu_CopyToSync", True))
                                item.Tag = i
                            End If
                            Try
                                ' The limit is read again here because this point is also reached
                                ' for paths outside local and USB disks, where the earlier read
                                ' was skipped.
                                PckMAXPC = CInt(ServerAPI1(i).Package_maxbackuppc)
                            Catch
                            End Try

                            ' The exclude-list items need backup enabled, PckMAXPC above 0, and
                            ' one existing file that is not under SyncFolderPath. IndexOf returns
                            ' 0 only when the lowercased target starts with the lowercased sync
                            ' path, so "D:\Sync\a.txt" with SyncFolderPath "D:\Sync" is refused
                            ' while "D:\Other\a.txt" is accepted.
                            If PF(i).APP_Function_Backup_Enable = True And PckMAXPC > 0 AndAlso TargetFiles.Length = 1 AndAlso Trim(CStr(TargetFiles.GetValue(0)) & "").ToLower.IndexOf(PF(i).SyncFolderPath.ToLower) <> 0 AndAlso File.Exists((CStr(TargetFiles.GetValue(0)))) = True Then


                                If HasShare = True Then
                                    Dim newThisSubMenuItem As ShellMenuItem = ThisMenuItem.SubMenu.AddItem("")
                                    newThisSubMenuItem.Separator = True
                                    HasShare = False
                                End If
                                ' The offered action mirrors FileTypeExcluded: an extension
                                ' already in Backup_ExcludeFileType gets RemoveExcludeFileList,
                                ' and any other extension gets AddExcludeFileList.
                                If FileTypeExcluded = False Then
                                    item = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("FileSystem_Menu_AddExcludeFileList", True), "AddExcludeFileList", PF(i).GetWording("FileSystem_Menu_AddExcludeFileList", True))
                                Else
                                    item = ThisMenuItem.SubMenu.AddItem(PF(i).GetWording("FileSystem_Menu_RemoveExcludeFileList", True), "RemoveExcludeFileList", PF(i).GetWording("FileSystem_Menu_RemoveExcludeFileList", True))
                                End If
                                item.Tag = i
                            End If


                            ' Removes this entry's top item when nothing went into its submenu,
                            ' using the index found right after the item was added.
                            If ThisMenuItem.SubMenu.ItemCount = 0 Then e.Menu.RemoveItem(ThisMenuEndPos)


                        Catch
                        End Try
                    End If
                End If


            Next

        End Sub
        '---------
        ' Event Click Event
        '---------
        Protected Overrides Function OnExecuteMenuItem(ByVal e As ExecuteItemEventArgs) As Boolean

            ' ------------------------------------------------------
            ' Get Menu Object
            ' ------------------------------------------------------
            Dim v0 As String = e.MenuItem.Verb
            Dim ExecuteRightMenuItemObj As ExecuteRightMenuClass
            Dim PF_i As Integer

            ' -----------------------------------
            ' Menu Item MenuSelect Execute Evevt
            ' -----------------------------------
            Try
                ' The PF index comes from the Tag set in OnGetMenuItems; if the conversion fails,
                ' PF_i keeps its default of 0 and entry 0 is used.
                PF_i = CInt(e.MenuItem.Tag)
            Catch ex As Exception

            End Try

            Dim PCID As String
            ' PCID is derived the same way as in OnGetMenuItems, so the config file names built
            ' below match those used when the menu was built; if the derivation throws, the raw
            ' USERID remains.
            PCID = PF(PF_i).USERID

            Try
                PCID = PF(PF_i).ObsazaAES_StringDecrypt(PF(PF_i).ObsazaAES_StringDecrypt(PCID.Split(CChar(":")).GetValue(1), PF(PF_i).GetPC_ID), "")
            Catch ex As Exception

            End Try

            ' Verbs are compared case-insensitively by lowercasing both sides. Branches that
            ' return False end here, and so do unrecognized verbs. Every other recognized verb,
            ' including the backup toggles, LinkCollaboration and the SPS verbs, falls through to
            ' the worker thread below, as does any verb whose branch throws.
            Try
                '--------------------------------------------------
                ' File System Executive Application Backup Object
                '--------------------------------------------------
                If v0.ToLower = "BackThis".ToLower Then
                    ' BackThis, StopBackThis and BackThisNow each set Backup_Enable and clear
                    ' SyncOnly through EnableBackup before the worker thread receives the verb.
                    EnableBackup(PF_i)
                ElseIf v0.ToLower = "StopBackThis".ToLower Then
                    EnableBackup(PF_i)
                ElseIf v0.ToLower = "BackThisNow".ToLower Then
                    EnableBackup(PF_i)
                ElseIf v0.ToLower = "UploadIt".ToLower Then

                ElseIf v0.ToLower = "UploadItAndDelete".ToLower Then

                ElseIf v0.ToLower = "MoveToSync".ToLower Then

                ElseIf v0.ToLower = "RemoveExcludeFileList".ToLower Then

                ElseIf v0.ToLower = "AddExcludeFileList".ToLower Then

                    '--------------------------------------------------
                ElseIf (v0.ToLower = "LinkCollaboration".ToLower) Then

                    ' The collaboration form receives the PF entry, its ServerAPI and the first
                    ' target, and is shown with StartMode "ADD_LP"; execution then continues to
                    ' the worker thread.
                    Dim LC As New obsaZaDLL.FormCollaboration()
                    LC.PF = PF(PF_i)
                    LC.SAPI = ServerAPI1(PF_i)
                    LC.StartMode = "ADD_LP"
                    LC.LocalPath = CStr(TargetFiles.GetValue((0)))

                    LC.Show()
                ElseIf (v0.ToLower = "ShareUriCopy".ToLower) Then
                    Dim IsRoot As Boolean = False
                    Dim jFolderID As String = ""
                    Dim titlefolderid As String = ""
                    Try
                        ' IsRoot follows the sync flag of the first target's rule; it selects
                        ' sysroot -5 instead of -3 in the URL.
                        If ((PF(PF_i).CheckPathRuleType(CStr(TargetFiles.GetValue(0))).isSync)) = True Then

                            IsRoot = True
                        End If
                    Catch
                    End Try
                    Try

                        ' Both the first target's parent folder and that folder's parent are
                        ' needed: the parent's config holds the target's ID, and the grandparent's
                        ' config, when it exists, holds the parent folder's ID.
                        Dim targetFolderTargetPath As String = PF(PF_i).GetParentPathFromPath(CStr(TargetFiles.GetValue(0)))
                        Dim TargetFolderBaseTargetPath As String = PF(PF_i).GetParentPathFromPath(targetFolderTargetPath)
                        Dim CFG_ININAME As String = ""
                        If IsRoot = True Then
                            CFG_ININAME = PF(PF_i).Backup_GetRealAWOPath(targetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        Else
                            CFG_ININAME = PF(PF_i).Backup_GetRealAWOPath(targetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        End If


                        ' Without a config in the parent folder, jFolderID stays empty, and
                        ' titlefolderid can then only come from the grandparent's config or from
                        ' the server lookup.
                        If File.Exists(CFG_ININAME) = True Then

                            Dim syncpath As String
                            syncpath = GetPrivateProfileString("PATHKEY", "PATHKEY", "", (CFG_ININAME), PF_i)


                            If Not syncpath.EndsWith("\") Then
                                syncpath = syncpath & "\"
                            End If
                            ' This is the same PATHKEY check as in OnGetMenuItems, here against
                            ' the parent folder: the target's FILE_ID or FOLDER_ID is taken only
                            ' when the config describes that folder.
                            If syncpath.ToLower = targetFolderTargetPath.ToLower & "\" Or syncpath.ToLower = targetFolderTargetPath.ToLower Then
                                If File.Exists(CStr(TargetFiles.GetValue((0)))) Then
                                    jFolderID = GetPrivateProfileString("FILE_ID", PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, PF_i)
                                ElseIf Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then


                                    jFolderID = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, PF_i)
                                End If
                            End If

                            ' titlefolderid is first read from the parent folder's own config and
                            ' then overwritten from the grandparent's config when that file
                            ' exists, so the grandparent's value wins.
                            titlefolderid = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(targetFolderTargetPath), "", (CFG_ININAME), PF_i)

                        End If
                        Dim CFG_2ININAME As String = ""
                        If IsRoot = True Then
                            CFG_2ININAME = PF(PF_i).Backup_GetRealAWOPath(TargetFolderBaseTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        Else
                            CFG_2ININAME = PF(PF_i).Backup_GetRealAWOPath(TargetFolderBaseTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        End If


                        If File.Exists(CFG_2ININAME) = True Then
                            titlefolderid = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(targetFolderTargetPath), "", (CFG_2ININAME), PF_i)
                        End If
                    Catch
                    End Try


                    Try
                        ' When neither config gave a parent ID, API_GetEntryInfo is called with
                        ' jFolderID and the item type matching what is on disk, and its PID is
                        ' used; a failed call leaves titlefolderid empty.
                        If String.IsNullOrEmpty(titlefolderid.Trim) = True Then
                            If File.Exists(CStr(TargetFiles.GetValue((0)))) = True Then
                                Dim TargetFolderIdInfo As ServerAPI.GetEntryInfoReturn = ServerAPI1(PF_i).API_GetEntryInfo(jFolderID, ServerAPI.FItemType.FItem_File)

                                titlefolderid = TargetFolderIdInfo.PID
                            ElseIf Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then
                                Dim TargetFolderIdInfo As ServerAPI.GetEntryInfoReturn = ServerAPI1(PF_i).API_GetEntryInfo(jFolderID, ServerAPI.FItemType.FItem_Folder)

                                titlefolderid = TargetFolderIdInfo.PID
                            Else
                                Dim TargetFolderIdInfo As ServerAPI.GetEntryInfoReturn = ServerAPI1(PF_i).API_GetEntryInfo(jFolderID, ServerAPI.FItemType.FItem_Unknown)
                                titlefolderid = TargetFolderIdInfo.PID
                            End If
                        End If
                    Catch
                    End Try
                    ' The URL base depends on the client. A private client uses
                    ' PrivateClientNavigate_Url only when it is non-blank and
                    ' GetPrivateClientBrand is empty, and GetPrivateClientShareUrl otherwise;
                    ' other clients use a fixed site. Directories add "isfo=y".
                    If PF(PF_i).IsPrivateClient = True Then
                        If IsRoot = True Then

                            If Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then

                                ' GetPrivateClientShareUrl is joined directly with "navigate/",
                                ' while PrivateClientNavigate_Url gets "/navigate/", so the share
                                ' URL is expected to end with a slash and the navigate URL not to.
                                If String.IsNullOrEmpty(PF(PF_i).PrivateClientNavigate_Url.Trim) = True Or String.IsNullOrEmpty(PF(PF_i).GetPrivateClientBrand) = False Then
                                    ' Every URL here ends with "v=", so OpenUrl appends the
                                    ' encoded login string directly after it.
                                    OpenUrl(PF(PF_i).GetPrivateClientShareUrl & "navigate/info/?ffid=" & jFolderID & "&sysroot=-5&pa=" & titlefolderid & "&tab=0&isfo=y&v=", True, PF_i)
                                Else
                                    OpenUrl(PF(PF_i).PrivateClientNavigate_Url & "/navigate/info/?ffid=" & jFolderID & "&sysroot=-5&pa=" & titlefolderid & "&tab=0&isfo=y&v=", True, PF_i)
                                End If

                            Else

                                If String.IsNullOrEmpty(PF(PF_i).PrivateClientNavigate_Url.Trim) = True Or String.IsNullOrEmpty(PF(PF_i).GetPrivateClientBrand) = False Then
                                    OpenUrl(PF(PF_i).GetPrivateClientShareUrl & "navigate/info/?ffid=" & jFolderID & "&sysroot=-5&pa=" & titlefolderid & "&tab=0&v=", True, PF_i)
                                Else
                                    OpenUrl(PF(PF_i).PrivateClientNavigate_Url & "/navigate/info/?ffid=" & jFolderID & "&sysroot=-5&pa=" & titlefolderid & "&tab=0&v=", True, PF_i)
                                End If

                            End If
                        Else

                            If Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then

                                If String.IsNullOrEmpty(PF(PF_i).PrivateClientNavigate_Url.Trim) = True Or String.IsNullOrEmpty(PF(PF_i).GetPrivateClientBrand) = False Then
                                    OpenUrl(PF(PF_i).GetPrivateClientShareUrl & "navigate/info/?ffid=" & jFolderID & "&sysroot=-3&pa=" & titlefolderid & "&tab=0&isfo=y&v=", True, PF_i)
                                Else
                                    OpenUrl(PF(PF_i).PrivateClientNavigate_Url & "/navigate/info/?ffid=" & jFolderID & "&sysroot=-3&pa=" & titlefolderid & "&tab=0&isfo=y&v=", True, PF_i)
                                End If

                            Else

                                If String.IsNullOrEmpty(PF(PF_i).PrivateClientNavigate_Url.Trim) = True Or String.IsNullOrEmpty(PF(PF_i).GetPrivateClientBrand) = False Then
                                    OpenUrl(PF(PF_i).GetPrivateClientShareUrl & "navigate/info/?ffid=" & jFolderID & "&sysroot=-3&pa=" & titlefolderid & "&tab=0&v=", True, PF_i)
                                Else
                                    OpenUrl(PF(PF_i).PrivateClientNavigate_Url & "/navigate/info/?ffid=" & jFolderID & "&sysroot=-3&pa=" & titlefolderid & "&tab=0&v=", True, PF_i)
                                End If

                            End If
                        End If
                        '------------------
                    ElseIf IsRoot = True Then
                        ' The fixed site gets the same parameters as the private-client URLs:
                        ' sysroot -5 for sync paths, -3 otherwise, and isfo=y for directories.
                        If Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then
                            OpenUrl("https://www.filecloud.example/navigate/info/?ffid=" & jFolderID & "&sysroot=-5&pa=" & titlefolderid & "&tab=0&isfo=y&v=", True, PF_i)
                        Else
                            OpenUrl("https://www.filecloud.example/navigate/info/?ffid=" & jFolderID & "&sysroot=-5&pa=" & titlefolderid & "&tab=0&v=", True, PF_i)
                        End If
                    Else
                        If Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then
                            OpenUrl("https://www.filecloud.example/navigate/info/?ffid=" & jFolderID & "&sysroot=-3&pa=" & titlefolderid & "&tab=0&isfo=y&v=", True, PF_i)
                        Else
                            OpenUrl("https://www.filecloud.example/navigate/info/?ffid=" & jFolderID & "&sysroot=-3&pa=" & titlefolderid & "&tab=0&v=", True, PF_i)
                        End If

                    End If
                    ' Returning False skips the worker thread; opening the share page is the whole
                    ' action.
                    Return False

                ElseIf v0.ToLower = "SPS Read".ToLower Then
                    ' SPS Read, Edit and New resolve IDs exactly as ShareUriCopy does, and differ
                    ' only in the type parameter R, E or N.
                    Dim IsRoot As Boolean = False
                    Dim ff_fileid As String = ""
                    Dim ff_fileParentID As String = ""
                    Try
                        If ((PF(PF_i).CheckPathRuleType(CStr(TargetFiles.GetValue(0))).isSync)) = True Then

                            IsRoot = True
                        End If
                    Catch
                    End Try
                    Try

                        Dim targetFolderTargetPath As String = PF(PF_i).GetParentPathFromPath(CStr(TargetFiles.GetValue(0)))
                        Dim TargetFolderBaseTargetPath As String = PF(PF_i).GetParentPathFromPath(targetFolderTargetPath)
                        Dim CFG_ININAME As String = ""
                        If IsRoot = True Then
                            CFG_ININAME = PF(PF_i).Backup_GetRealAWOPath(targetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        Else
                            CFG_ININAME = PF(PF_i).Backup_GetRealAWOPath(targetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        End If


                        If File.Exists(CFG_ININAME) = True Then

                            Dim syncpath As String

                            syncpath = GetPrivateProfileString("PATHKEY", "PATHKEY", "", (CFG_ININAME), PF_i)



                            If Not syncpath.EndsWith("\") Then
                                syncpath = syncpath & "\"
                            End If
                            If syncpath.ToLower = targetFolderTargetPath.ToLower & "\" Or syncpath.ToLower = targetFolderTargetPath.ToLower Then
                                If File.Exists(CStr(TargetFiles.GetValue((0)))) Then
                                    ff_fileid = GetPrivateProfileString("FILE_ID", PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, PF_i)
                                ElseIf Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then


                                    ff_fileid = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, PF_i)
                                End If
                            End If

                            ' ff_fileParentID is the parent folder's ID, replaced by the
                            ' grandparent config's value when that file exists.
                            ff_fileParentID = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(targetFolderTargetPath), "", (CFG_ININAME), PF_i)

                        End If
                        Dim CFG_2ININAME As String = ""
                        If IsRoot = True Then
                            CFG_2ININAME = PF(PF_i).Backup_GetRealAWOPath(TargetFolderBaseTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        Else
                            CFG_2ININAME = PF(PF_i).Backup_GetRealAWOPath(TargetFolderBaseTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        End If


                        If File.Exists(CFG_2ININAME) = True Then
                            ff_fileParentID = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(targetFolderTargetPath), "", (CFG_2ININAME), PF_i)
                        End If
                    Catch
                    End Try

                    Dim webrelayToken As String = ""
                    If Trim(ServerAPI1(PF_i).WebRelayURL) = "" Then
                        webrelayToken = ServerAPI1(PF_i).Token(10)
                    End If
                    OpenUrl("http://203.0.113.10:8080/SPSConnect/SpseditorView.aspx?type=R&webrelay=" & ServerAPI1(PF_i).WebRelayURL.Replace("http://", "") & "&token=" & ServerAPI1(PF_i).Token(10) & "&parentid=" & ff_fileParentID & "&fileid=" & ff_fileid & "&filename=" & System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))))), False, PF_i)


                ElseIf v0.ToLower = "SPS Edit".ToLower Then
                    Dim IsRoot As Boolean = False
                    Dim ff_fileid As String = ""
                    Dim ff_fileParentID As String = ""
                    Try
                        If ((PF(PF_i).CheckPathRuleType(CStr(TargetFiles.GetValue(0))).isSync)) = True Then

                            IsRoot = True
                        End If
                    Catch
                    End Try
                    Try

                        Dim targetFolderTargetPath As String = PF(PF_i).GetParentPathFromPath(CStr(TargetFiles.GetValue(0)))
                        Dim TargetFolderBaseTargetPath As String = PF(PF_i).GetParentPathFromPath(targetFolderTargetPath)
                        Dim CFG_ININAME As String = ""
                        If IsRoot = True Then
                            CFG_ININAME = PF(PF_i).Backup_GetRealAWOPath(targetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        Else
                            CFG_ININAME = PF(PF_i).Backup_GetRealAWOPath(targetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        End If


                        If File.Exists(CFG_ININAME) = True Then

                            Dim syncpath As String

                            syncpath = GetPrivateProfileString("PATHKEY", "PATHKEY", "", (CFG_ININAME), PF_i)


                            If Not syncpath.EndsWith("\") Then
                                syncpath = syncpath & "\"
                            End If
                            If syncpath.ToLower = targetFolderTargetPath.ToLower & "\" Or syncpath.ToLower = targetFolderTargetPath.ToLower Then
                                If File.Exists(CStr(TargetFiles.GetValue((0)))) Then
                                    ff_fileid = GetPrivateProfileString("FILE_ID", PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, PF_i)
                                ElseIf Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then


                                    ff_fileid = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, PF_i)
                                End If
                            End If

                            ff_fileParentID = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(targetFolderTargetPath), "", (CFG_ININAME), PF_i)

                        End If
                        Dim CFG_2ININAME As String = ""
                        If IsRoot = True Then
                            CFG_2ININAME = PF(PF_i).Backup_GetRealAWOPath(TargetFolderBaseTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        Else
                            CFG_2ININAME = PF(PF_i).Backup_GetRealAWOPath(TargetFolderBaseTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        End If


                        If File.Exists(CFG_2ININAME) = True Then
                            ff_fileParentID = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(targetFolderTargetPath), "", (CFG_2ININAME), PF_i)
                        End If
                    Catch
                    End Try

                    Dim webrelayToken As String = ""
                    If Trim(ServerAPI1(PF_i).WebRelayURL) = "" Then
                        webrelayToken = ServerAPI1(PF_i).Token(10)
                    End If
                    ' This is the edit variant with type=E; like the other SPS verbs, it falls
                    ' through to the worker thread.
                    OpenUrl("http://203.0.113.10:8080/SPSConnect/SpseditorView.aspx?type=E&webrelay=" & ServerAPI1(PF_i).WebRelayURL.Replace("http://", "") & "&token=" & ServerAPI1(PF_i).Token(10) & "&parentid=" & ff_fileParentID & "&fileid=" & ff_fileid & "&filename=" & System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))))), False, PF_i)
                ElseIf v0.ToLower = "SPS New".ToLower Then

                    Dim IsRoot As Boolean = False
                    Dim ff_fileid As String = ""
                    Dim ff_fileParentID As String = ""
                    Try
                        If ((PF(PF_i).CheckPathRuleType(CStr(TargetFiles.GetValue(0))).isSync)) = True Then

                            IsRoot = True
                        End If
                    Catch
                    End Try
                    Try

                        Dim targetFolderTargetPath As String = PF(PF_i).GetParentPathFromPath(CStr(TargetFiles.GetValue(0)))
                        Dim TargetFolderBaseTargetPath As String = PF(PF_i).GetParentPathFromPath(targetFolderTargetPath)
                        Dim CFG_ININAME As String = ""
                        If IsRoot = True Then
                            CFG_ININAME = PF(PF_i).Backup_GetRealAWOPath(targetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        Else
                            CFG_ININAME = PF(PF_i).Backup_GetRealAWOPath(targetFolderTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        End If


                        If File.Exists(CFG_ININAME) = True Then

                            Dim syncpath As String

                            syncpath = GetPrivateProfileString("PATHKEY", "PATHKEY", "", (CFG_ININAME), PF_i)


                            If Not syncpath.EndsWith("\") Then
                                syncpath = syncpath & "\"
                            End If
                            If syncpath.ToLower = targetFolderTargetPath.ToLower & "\" Or syncpath.ToLower = targetFolderTargetPath.ToLower Then
                                If File.Exists(CStr(TargetFiles.GetValue((0)))) Then
                                    ff_fileid = GetPrivateProfileString("FILE_ID", PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, PF_i)
                                ElseIf Directory.Exists(CStr(TargetFiles.GetValue((0)))) = True Then


                                    ff_fileid = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))), "", CFG_ININAME, PF_i)
                                End If
                            End If

                            ff_fileParentID = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(targetFolderTargetPath), "", (CFG_ININAME), PF_i)

                        End If
                        Dim CFG_2ININAME As String = ""
                        If IsRoot = True Then
                            CFG_2ININAME = PF(PF_i).Backup_GetRealAWOPath(TargetFolderBaseTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        Else
                            CFG_2ININAME = PF(PF_i).Backup_GetRealAWOPath(TargetFolderBaseTargetPath, False) & "\.awo\" & PCID & "_-10000_info.eeesync"
                        End If


                        If File.Exists(CFG_2ININAME) = True Then
                            ff_fileParentID = GetPrivateProfileString("FOLDER_ID", PF(PF_i).GetNameFromPath(targetFolderTargetPath), "", (CFG_2ININAME), PF_i)
                        End If
                    Catch
                    End Try

                    Dim webrelayToken As String = ""
                    If Trim(ServerAPI1(PF_i).WebRelayURL) = "" Then
                        webrelayToken = ServerAPI1(PF_i).Token(10)
                    End If
                    ' This is the new-file variant with type=N, built from the same IDs and
                    ' encoded file name as the read and edit variants.
                    OpenUrl("http://203.0.113.10:8080/SPSConnect/SpseditorView.aspx?type=N&webrelay=" & ServerAPI1(PF_i).WebRelayURL.Replace("http://", "") & "&token=" & ServerAPI1(PF_i).Token(10) & "&parentid=" & ff_fileParentID & "&fileid=" & ff_fileid & "&filename=" & System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(PF(PF_i).GetNameFromPath(CStr(TargetFiles.GetValue((0)))))), False, PF_i)
                ElseIf v0.ToLower.StartsWith("ViewOldVersion".ToLower) Then
                    Dim TargetFILEID As String = ""
                    Dim TargetParentFolderID As String = ""
                    Try
                        ' For the verb "ViewOldVersion:123:45", the file ID is "123" and the
                        ' parent ID is "45"; a missing field makes GetValue throw and leaves that
                        ' ID empty.
                        TargetFILEID = CStr(v0.Split(CChar(":")).GetValue(1) & "")

                    Catch
                    End Try
                    Try
                        TargetParentFolderID = CStr(v0.Split(CChar(":")).GetValue(2) & "")

                    Catch
                    End Try

                    ' For private clients, HomeCloud_IsHomeCloud also forces
                    ' GetPrivateClientShareUrl. Each variant adds "t=1" and ends with "v=" for the
                    ' login string.
                    If PF(PF_i).IsPrivateClient = True Then
                        If String.IsNullOrEmpty(PF(PF_i).PrivateClientNavigate_Url.Trim) = True Or String.IsNullOrEmpty(PF(PF_i).GetPrivateClientBrand) = False Or PF(PF_i).HomeCloud_IsHomeCloud = True Then
                            OpenUrl(PF(PF_i).GetPrivateClientShareUrl & "navigate/info/?ffid=" & TargetFILEID & "&sysroot=-3&pa=" & TargetParentFolderID & "&t=1" & "&v=", True, PF_i)
                        Else
                            OpenUrl(PF(PF_i).PrivateClientNavigate_Url & "/navigate/info/?ffid=" & TargetFILEID & "&sysroot=-3&pa=" & TargetParentFolderID & "&t=1" & "&v=", True, PF_i)
                        End If
                    Else

                        OpenUrl("https://www.filecloud.example/navigate/info/?ffid=" & TargetFILEID & "&sysroot=-3&pa=" & TargetParentFolderID & "&t=1" & "&v=", True, PF_i)
                    End If
                    ' Returning False keeps this verb from reaching the worker thread.
                    Return False
                ElseIf v0.ToLower = "SyncFirst".ToLower Then
                    ' Backup_BackupNow receives the whole TargetFiles array, not only the first
                    ' entry.
                    PF(PF_i).Backup_BackupNow(TargetFiles)

                    Return False
                Else
                    Return False
                End If
            Catch

            End Try

            Try

                ' The worker gets the PF entry, its ServerAPI, the verb and a clone of
                ' TargetFiles, so the thread does not share the array with this instance.
                ExecuteRightMenuItemObj = New ExecuteRightMenuClass
                ExecuteRightMenuItemObj.SAPI = ServerAPI1(PF_i)
                ExecuteRightMenuItemObj.inPF = PF(PF_i)
                ExecuteRightMenuItemObj.TargetFiles = CType(TargetFiles.Clone(), String())
                ExecuteRightMenuItemObj.Verb = e.MenuItem.Verb
                ' ExecuteMenu runs on a new thread, so the shell's call returns without waiting; a
                ' failure to start is swallowed.
                EMI_Thread = New Threading.Thread(AddressOf ExecuteRightMenuItemObj.ExecuteMenu)
                EMI_Thread.Start()
            Catch
            End Try
            ' True is returned for every verb that reaches this point, whether or not the thread
            ' started.
            Return True

        End Function
        Public Sub OpenUrl(ByVal linkurl As String, ByVal WithLogin As Boolean, ByVal PF_i As Integer)
            Dim loginauth As String = ""


            If WithLogin = True Then
                loginauth = HttpUtility.UrlEncode(PF(PF_i).GetWebAuthenString("", ""))
                Try
                    If linkurl.ToLower(System.Globalization.CultureInfo.InvariantCulture).EndsWith("v=") = True Then
                        System.Diagnostics.Process.Start(linkurl & loginauth)
                    ElseIf linkurl.ToLower(System.Globalization.CultureInfo.InvariantCulture).IndexOf("?") > 0 Then
                        System.Diagnostics.Process.Start(linkurl & "&v=" & loginauth)
                    Else
                        System.Diagnostics.Process.Start(linkurl & "?v=" & loginauth)
                    End If

                Catch ex As Exception
                End Try
            Else
                Try
                    ' Without login, the URL is passed to Process.Start unchanged.
                    System.Diagnostics.Process.Start(linkurl)
                Catch ex As Exception

                End Try
            End If

        End Sub
        ''' <summary>
        ''' Sets Backup_Enable and clears SyncOnly on the chosen entry; errors are swallowed, so a
        ''' failing first assignment also skips the second.
        ''' </summary>
        Private Sub EnableBackup(ByVal PF_i As Integer)
            Try
                PF(PF_i).Backup_Enable = True

                PF(PF_i).SyncOnly = False

            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Calls API_Initbackup with Backup_RootFolderID and the PC name. A numeric reply is passed
        ''' to EnableBackupFolder with that name, and anything else leads to DisableBackupFolder.
        ''' </summary>
        Private Sub InitBackupPC(ByVal PF_i As Integer)
            Try
                Dim PCNAME = PF(PF_i).PC_Name
                Dim ReturnFolderID As String = ServerAPI1(PF_i).API_Initbackup(PF(PF_i).Backup_RootFolderID, PCNAME, False)
                If IsNumeric(ReturnFolderID) Then

                    PF(PF_i).EnableBackupFolder(ReturnFolderID, PCNAME)
                    PF(PF_i).EnableBackupFolder(ReturnFolderID, PCNAME)

                Else
                    PF(PF_i).DisableBackupFolder()
                    ' An empty reply only disables; a non-empty, non-numeric reply also switches
                    ' DashBoardShowForm to uiLimtedShowForm.
                    If ReturnFolderID.Trim = "" Then
                    Else
                        PF(PF_i).DashBoardShowForm = obsaZaDLL.PublicFunction.DashBoardShowFormType.uiLimtedShowForm
                    End If
                End If


            Catch ex As Exception
            End Try

        End Sub
        '--------------------------------------------------
        ' Register and Unregister Extension
        '--------------------------------------------------
        <ComRegisterFunction()> _
        Public Shared Sub Register(ByVal t As Type)

            ' Registers this class as a context menu extension; the Type argument supplied by COM
            ' registration is not used, and a registration failure is swallowed.
            Try
                ContextMenuExtension.RegisterExtension(GetType(BackupContextMenuExtension))
                Return
            Catch ex As Exception
            End Try
        End Sub


        ' ---------------------
        ' Unregister Extension
        ' ---------------------
        <ComUnregisterFunction()> _
        Public Shared Sub UnRegister(ByVal t As Type)
            ' Unregistration is not wrapped in Try, so an exception here reaches the caller
            ' performing COM unregistration.
            ContextMenuExtension.UnRegisterExtension(GetType(BackupContextMenuExtension))
        End Sub
    End Class

End Namespace
