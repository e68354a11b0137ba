Imports Obsaza.Utility

''' <summary>Each verb run the way the file manager runs it: the example program plays the file manager.</summary>
<Collection("Product")>
Public Class VerbTests
    Implements IClassFixture(Of CloudService)
    Private ReadOnly p As Product
    Private ReadOnly service As CloudService
    Private ReadOnly user As String = "\" & Product.UserId

    Public Sub New(ByVal product As Product, ByVal cloud As CloudService)
        p = product
        p.Reset()
        service = cloud
    End Sub

    ''' <summary>Runs the example on path with verb (mono's options first) and returns what it printed; the item must be in the menu.</summary>
    Private Function Run(ByVal path As String, ByVal verb As String, Optional ByVal monoOptions As String = "") As String
        Dim info As New ProcessStartInfo("mono", monoOptions & " """ & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElraTecExample.exe") & """ """ & path & """ --verb " & verb)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using proc = Process.Start(info)
            Dim output As String = proc.StandardOutput.ReadToEnd()
            Assert.True(proc.WaitForExit(60000))
            Assert.True(proc.ExitCode = 0, output)
            Return output
        End Using
    End Function

    <Fact>
    Public Sub BackThis_AddsTheRuleAndTellsTheSyncProgram()
        Dim file As String = p.NewFile("other", "a.txt")
        Using running = p.StartService()
            Dim output As String = Run(file, "BackThis")
            Assert.Contains(Product.Caption & " [" & Product.Caption & "]", output)
            Assert.Contains("    Back up this item [BackThis]", output)
            ' The sync program is stopped by its name (HKLM Product\SNAME).
            Assert.True(running.WaitForExit(5000))
        End Using
        Assert.Equal("0", p.GetValue(user & "\BackupSetting\BackupRule", file))
        Assert.Equal("0", p.GetValue(user & "\BackupRule", file))
        Assert.Equal("1", p.GetValue(user & "\BackupSetting", "BackupEnable"))
        Assert.Equal("1", p.GetValue(user & "\BackupSetting", "DBNeedReload"))
        Assert.Equal("0", p.GetValue("", "SyncOnly"))
        Assert.Equal("Your settings have been saved.", p.GetValue("", "NewPop"))
    End Sub

    <Fact>
    Public Sub StopBackThis_ExcludesTheFolderAndClearsItsOverlayState()
        Dim folder As String = p.Item("backup", "docs")
        Dim file As String = p.NewFile("backup", "docs", "a.txt")
        p.SetMirrorValue("PRESENTATION", folder, "1")
        p.SetMirrorValue("PRESENTATION", file, "1")
        Using running = p.StartService()
            Run(folder, "StopBackThis")
            Assert.True(running.WaitForExit(5000))
        End Using
        Assert.Equal("1", p.GetValue(user & "\BackupExcluRule", folder & "\"))
        Assert.Equal("", p.MirrorValue("PRESENTATION", folder))
        Assert.Equal("", p.MirrorValue("PRESENTATION", file))
        Assert.Equal("1", p.GetValue(user & "\BackupSetting", "DBNeedReload"))
    End Sub

    <Fact>
    Public Sub BackThisNow_RestartsTheSyncProgramAndLeavesBackupNowItems()
        Dim file As String = p.NewFile("backup", "a.txt")
        Using running = p.StartService()
            Run(file, "BackThisNow")
            Assert.True(running.WaitForExit(5000))
        End Using
        Assert.Single(p.Services())
        Assert.Equal({p.Service & ".exe ", p.Service & ".exe "}, p.Started(2))
        ' What the sync program's findBackupNowItems and getHasBackupNowItem read.
        Assert.Equal({file}, p.ValueNames(user & "\BackupNow"))
        Assert.Equal("1", p.GetValue(user & "\BackupSetting", "HasBackupNowItem"))
        Assert.Equal("1", p.GetValue(user & "\BackupSetting", "BackupEnable"))
    End Sub

    <Fact>
    Public Sub MoveToSync_CopiesIntoATimeNamedFolderOfTheSyncFolder()
        Dim file As String = p.NewFile("other", "a.txt")
        Run(file, "MoveToSync")
        Dim copied As String = Assert.Single(Directory.GetDirectories(p.Item("sync")))
        Assert.Matches("^\d{8}_\d{6}$", Path.GetFileName(copied))
        Assert.Equal("data", IO.File.ReadAllText(Path.Combine(copied, "a.txt")))
        Assert.True(IO.File.Exists(file))
        ' The sync folder's wizard had not run: it is started, and the copy goes on.
        Assert.Equal({"ASUSWSMySyncFolder.exe "}, p.Started(1))
    End Sub

    <Theory>
    <InlineData("tmp", "AddExcludeFileList", "tmp|pdf", 0)>
    <InlineData("tmp|pdf|bak", "RemoveExcludeFileList", "tmp|bak", 1)>
    <InlineData("pdf", "RemoveExcludeFileList", "", 1)>
    Public Sub ExcludeFileList_TheFileTypeJoinsOrLeavesTheList(ByVal before As String, ByVal verb As String, ByVal after As String, ByVal starts As Integer)
        ' Offered once the service says the package backs up computers (maxbackuppc > 0).
        service.SignIn(p)
        p.SetValue(user & "\BackupSetting", "ExcludeFileType", before)
        Run(p.NewFile("other", "a.pdf"), verb)
        Assert.Equal(after, p.GetValue(user & "\BackupSetting", "ExcludeFileType"))
        Assert.Contains("POST /member/requesttoken/ 0", service.Calls())
        ' Removing a type starts the sync program when it is not running.
        Assert.Equal(starts, p.Started(starts).Length)
    End Sub

    <Theory>
    <InlineData("ViewOldVersion:11:7", "navigate/info/?ffid=11&sysroot=-3&pa=7&t=1&v=tok002")>
    <InlineData("ShareUriCopy", "navigate/info/?ffid={0}&sysroot=-3&pa=-3&tab=0&isfo=y&v=tok002")>
    Public Sub ShareAndVersions_OpenTheLinkToTheEntry(ByVal verb As String, ByVal link As String)
        service.SignIn(p)
        ' A private service whose address is the stand-in's; the web pages sign in with the token the sync program keeps.
        p.WriteLanguage("PrivateCloud", New Dictionary(Of String, String) From {{"SG_URL", service.Url & "/sg/"}, {"ShareEnable", "YES"}, {"ShowGetOldVersion", "YES"}})
        p.SetValue(user & "\BackupSetting", "Token", New SimpleEncrypt().StringEncrypt("tok002"))
        Try
            Dim file As String = p.NewFile("backup", "docs", "report.pdf")
            p.SetMirrorValue("FILE_ID", file, "11")
            p.SetMirrorValue("FOLDER_ID", p.Item("backup", "docs"), "7")
            ' The backup folder's id is this computer's backup folder on the service; its parent is not in the mirror files.
            Dim pf = obsaZaDLL.PublicFunction.GetNewPF("200809170900", p.App)
            Dim folderID As String = obsaZaDLL.ServerAPI.GetServerAPI(pf, True, "").API_Initbackup(pf.Backup_RootFolderID, pf.PC_Name, False)
            p.SetMirrorValue("FOLDER_ID", p.Item("backup"), folderID)
            Dim target As String = If(verb = "ShareUriCopy", p.Item("backup"), file)
            ' No browser under Mono: the trace shows the link the extension hands to Process.Start.
            Dim output As String = Run(target, verb, "--trace=M:System.Diagnostics.Process:Start")
            Assert.Contains(":" & service.Url & "/" & String.Format(link, folderID) & "])", output)
        Finally
            IO.File.Delete(Path.Combine(p.App, "LANGUAGE", "PrivateCloud.resx"))
        End Try
    End Sub

    <Fact>
    Public Sub SendToBigPacker_QueuesTheExistingTargetsAndStartsThePacker()
        Dim file As String = p.NewFile("other", "a.txt")
        Dim run As New ElraTec.ExecuteRightMenuClass()
        run.inPF = obsaZaDLL.PublicFunction.GetNewPF("200809170900", p.App)
        run.TargetFiles = {file, p.Item("backup"), p.Item("other", "gone.txt")}
        run.Verb = "SendToBigPacker"
        run.ExecuteMenu()
        Dim task As String = Assert.Single(Registry.CurrentUser.OpenSubKey(p.Base & user & "\BigPacker\Inbox").GetSubKeyNames())
        Assert.Equal({file, p.Item("backup")}.OrderBy(Function(s) s, StringComparer.Ordinal), p.ValueNames(user & "\BigPacker\Inbox\" & task))
        Assert.Equal({"BriveriaWSBigPacker.exe " & task}, p.Started(1))
    End Sub
End Class
