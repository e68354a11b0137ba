Imports obsaZaDLL

''' <summary>The rules the menu and the verbs rest on, read from and written to where the sync program keeps them.</summary>
<Collection("Product")>
Public Class RuleTests
    Private ReadOnly p As Product
    ''' <summary>
    ''' Built after Reset from the install folder; every direct call to ExecuteRightMenuClass in
    ''' this class uses it as inPF.
    ''' </summary>
    Private ReadOnly pf As PublicFunction

    Public Sub New(ByVal product As Product)
        p = product
        p.Reset()
        pf = PublicFunction.GetNewPF("200809170900", p.App)
    End Sub

    ''' <summary>
    ''' backup2 shares backup's leading characters yet is no backup item, so the classification goes
    ''' by folder, not by string prefix; extra counts as sync through the type "1" rule written
    ''' below.
    ''' </summary>
    <Theory>
    <InlineData("sync\a.txt", True, False, False, False)>
    <InlineData("extra\a.txt", True, False, False, False)>
    <InlineData("backup", False, True, False, False)>
    <InlineData("backup\sub\a.txt", False, True, False, False)>
    <InlineData("backup2\a.txt", False, False, False, False)>
    <InlineData("team\a.txt", False, False, True, False)>
    <InlineData("biz\a.txt", False, False, False, True)>
    Public Sub CheckPathRuleType_ClassifiesThePath(ByVal relative As String, ByVal isSync As Boolean, ByVal isBackup As Boolean, ByVal isTeam As Boolean, ByVal isBusiness As Boolean)
        ' Extra sync folders are kept as type "1" rules beside the backup items (type "0").
        p.SetValue("\" & Product.UserId & "\BackupRule", p.Item("extra"), "1")
        ' Splitting on "\" lets Item join the parts with the platform's separator; the paths need
        ' not exist.
        Dim rule = pf.CheckPathRuleType(p.Item(relative.Split("\"c)))
        Assert.Equal({isSync, isBackup, isTeam, isBusiness}, {rule.isSync, rule.isBackup, rule.isTeam, rule.isBusiness})
    End Sub

    ''' <summary>
    ''' Adding takes the extension in lower case (Report.PDF gives pdf) and skips a type already
    ''' listed; an empty list becomes |pdf while tmp| becomes tmp|pdf. Removing works at the end,
    ''' start or middle, and leaves the list alone when the type isn't in it.
    ''' </summary>
    <Theory>
    <InlineData("AddExcludeFileList", "tmp", "Report.PDF", "tmp|pdf")>
    <InlineData("AddExcludeFileList", "tmp|pdf", "a.PDF", "tmp|pdf")>
    <InlineData("AddExcludeFileList", "", "a.pdf", "|pdf")>
    <InlineData("AddExcludeFileList", "tmp|", "a.pdf", "tmp|pdf")>
    <InlineData("RemoveExcludeFileList", "tmp|bak|log", "a.log", "tmp|bak")>
    <InlineData("RemoveExcludeFileList", "tmp|bak|log", "a.tmp", "bak|log")>
    <InlineData("RemoveExcludeFileList", "tmp|bak|log", "a.bak", "tmp|log")>
    <InlineData("RemoveExcludeFileList", "tmp|bak", "a.pdf", "tmp|bak")>
    Public Sub ExcludeFileTypeList_IsEditedInPlace(ByVal verb As String, ByVal before As String, ByVal name As String, ByVal after As String)
        p.SetValue("\" & Product.UserId & "\BackupSetting", "ExcludeFileType", before)
        ' The menu class is driven directly, without the extension or its worker thread, and the
        ' assertion reads the registry right after ExecuteMenu returns.
        Dim run As New ElraTec.ExecuteRightMenuClass()
        run.inPF = pf
        run.TargetFiles = {p.NewFile("other", name)}
        run.Verb = verb
        run.ExecuteMenu()
        Assert.Equal(after, p.GetValue("\" & Product.UserId & "\BackupSetting", "ExcludeFileType"))
    End Sub

    <Fact>
    Public Sub GetWording_FallsBackToEnglish()
        ' The culture and the French file are both restored in Finally, because the thread and the
        ' install folder are shared with later tests.
        Dim ui = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("fr-FR")
            ' No file for the language: the English one.
            Assert.Equal("Back up now", pf.GetWording("BackupContentmenu_BackThisNow", True))
            p.WriteLanguage("fr-fr", New Dictionary(Of String, String) From {{"BackupContentmenu_BackThis", "Sauvegarder"}})
            ' A key present in fr-fr.resx is taken from it.
            Assert.Equal("Sauvegarder", pf.GetWording("BackupContentmenu_BackThis", True))
            ' A key that the French file lacks still falls back to English.
            Assert.Equal("Back up now", pf.GetWording("BackupContentmenu_BackThisNow", True))
            ' With False as the second argument there is no fallback, and a missing key gives an
            ' empty string.
            Assert.Equal("", pf.GetWording("BackupContentmenu_BackThisNow", False))
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = ui
            File.Delete(Path.Combine(p.App, "LANGUAGE", "fr-fr.resx"))
        End Try
    End Sub

    <Fact>
    Public Sub SyncFirst_LeavesBackupNowItemsForTheSyncProgram()
        Dim file As String = p.NewFile("sync", "a.txt")
        Dim extension = LogicNP.EZShellExtensions.ContextMenuExtension.Create(GetType(ElraTec.FileSystemBrowser.BackupContextMenuExtension.BackupContextMenuExtension))
        Dim menu As New LogicNP.EZShellExtensions.ShellMenu()
        menu.AddItem("Open", "open", "")
        ' For a file in the sync folder, SyncFirst is the first and only item of the product's
        ' submenu.
        Dim item = Product.ProductItem(extension.QueryContextMenu({file}, menu, 0)).SubMenu.GetItem(0)
        Assert.Equal("SyncFirst", item.Verb)
        ' InvokeCommand returns False here; what the verb leaves behind is checked in the registry
        ' below.
        Assert.False(extension.InvokeCommand(item))
        ' What the sync program's findBackupNowItems and getHasBackupNowItem read.
        Assert.Equal({file}, p.ValueNames("\" & Product.UserId & "\BackupNow"))
        Assert.Equal("1", p.GetValue("\" & Product.UserId & "\BackupSetting", "HasBackupNowItem"))
    End Sub

    <Fact>
    Public Sub StopBackThis_OnAnItemUnderARule_ExcludesItAsTheSyncProgramLoadsIt()
        Dim file As String = p.NewFile("backup", "a.txt")
        Dim folder As String = p.Item("backup", "docs")
        Directory.CreateDirectory(folder)
        Dim run As New ElraTec.ExecuteRightMenuClass()
        run.inPF = pf
        ' The targets are a file and a folder under the rule, plus the rule's own folder.
        run.TargetFiles = {file, folder, p.Item("backup")}
        run.Verb = "StopBackThis"
        run.ExecuteMenu()
        ' A file is excluded with 0 and a folder with 1 under its name plus a trailing separator;
        ' the rule folder itself is not excluded, but its BackupRule entry is removed.
        Assert.Equal("0", p.GetValue("\" & Product.UserId & "\BackupExcluRule", file))
        Assert.Equal("1", p.GetValue("\" & Product.UserId & "\BackupExcluRule", folder & "\"))
        ' ValueNames sorts ordinally, so a.txt comes before docs; this list keeps the folder
        ' without the trailing separator.
        Assert.Equal({file, folder}, p.ValueNames("\" & Product.UserId & "\BackupSetting\BackupExcluRule"))
        Assert.Empty(p.ValueNames("\" & Product.UserId & "\BackupRule"))
        Assert.Equal("1", p.GetValue("\" & Product.UserId & "\BackupSetting", "DBNeedReload"))
    End Sub

    ''' <summary>Runs verb through the menu class on targets, as the extension's worker does.</summary>
    Private Sub Execute(ByVal verb As String, ByVal ParamArray targets() As String)
        ' The same steps as the direct calls above, for tests that vary only the verb and the
        ' targets.
        Dim run As New ElraTec.ExecuteRightMenuClass()
        run.inPF = pf
        run.TargetFiles = targets
        run.Verb = verb
        run.ExecuteMenu()
    End Sub

    <Fact>
    Public Sub BackThis_OnAnExcludedItem_DropsTheExclusionInsteadOfAddingARule()
        Dim file As String = p.NewFile("backup", "a.txt")
        ' Both exclusion lists name the file before BackThis runs.
        p.SetValue("\" & Product.UserId & "\BackupExcluRule", file, "0")
        p.SetValue("\" & Product.UserId & "\BackupSetting\BackupExcluRule", file, "")
        Execute("BackThis", file)
        Assert.Empty(p.ValueNames("\" & Product.UserId & "\BackupExcluRule"))
        Assert.Empty(p.ValueNames("\" & Product.UserId & "\BackupSetting\BackupExcluRule"))
        Assert.Empty(p.ValueNames("\" & Product.UserId & "\BackupSetting\BackupRule"))
        ' Only Reset's rule for the backup folder is left: BackThis on an item under it just drops
        ' the exclusion.
        Assert.Equal({p.Item("backup")}, p.ValueNames("\" & Product.UserId & "\BackupRule"))
    End Sub

    <Fact>
    Public Sub StopBackThis_BeforeTheBackupWizard_StartsTheWizardInstead()
        p.SetValue("\" & Product.UserId & "\BackupSetting", "BackupWizardHadRun", "0")
        Execute("StopBackThis", p.Item("backup"))
        Assert.Equal({"ASUSWSBackup.exe "}, p.Started(1))
        ' Nothing else changes: the rule stays, no exclusion is written and DBNeedReload stays
        ' unset.
        Assert.Equal({p.Item("backup")}, p.ValueNames("\" & Product.UserId & "\BackupRule"))
        Assert.Empty(p.ValueNames("\" & Product.UserId & "\BackupExcluRule"))
        Assert.Null(p.GetValue("\" & Product.UserId & "\BackupSetting", "DBNeedReload"))
    End Sub

    <Fact>
    Public Sub MoveToSync_EachRunGetsItsOwnTimeNamedFolder_AndANameAlreadyThereIsSkipped()
        p.SetValue("\" & Product.UserId & "\BackupSetting", "MySyncFolderWizardHadRun", "1")
        Dim first As String = p.NewFile("other", "a", "x.txt")
        Dim second As String = p.NewFile("other", "b", "x.txt")
        ' Both files are named x.txt; the second gets other content, so the copy shows which one
        ' was kept.
        File.WriteAllText(second, "other data")
        Dim folder As String = p.Item("other", "c")
        p.NewFile("other", "c", "d", "y.txt")
        ' Two runs on the same targets must give two separate folders, not one merged folder.
        For run As Integer = 1 To 2
            Execute("MoveToSync", first, second, folder)
        Next
        Dim copies As String() = Directory.GetDirectories(p.Item("sync"))
        Assert.Equal(2, copies.Length)
        For Each copy In copies
            ' Each folder's name is eight digits, an underscore and six digits, with an optional
            ' underscore and number after them.
            Assert.Matches("^\d{8}_\d{6}(_\d+)?$", Path.GetFileName(copy))
            ' Each copy holds the first x.txt's content: the second file with that name is
            ' skipped.
            Assert.Equal("data", File.ReadAllText(Path.Combine(copy, "x.txt")))
            ' Folders are copied with their whole tree.
            Assert.Equal("data", File.ReadAllText(Path.Combine(copy, "c", "d", "y.txt")))
        Next
        ' The source stays in place, so the verb copies rather than moves.
        Assert.True(File.Exists(second))
    End Sub
End Class
