<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each verb as the setup runs it: InstallAction.exe &lt;verb&gt; from an install folder that the
''' HKLM Product entry names.
''' </summary>
Public Class VerbTests

    ''' <summary>
    ''' Shell extension approval list: the test writes the menu extension's value under its CLSID in
    ''' lower case, and the install kill verb must remove it.
    ''' </summary>
    Private Const Approved As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved"
    Private Const MenuClsid As String = "{B1B96B20-DA1D-4A3C-92C1-7229B32F2326}"
    ''' <summary>
    ''' UninstallClearReg removes this CLSID from both registry views, while the menu CLSID survives
    ''' that verb.
    ''' </summary>
    Private Const OverlayClsid As String = "{FE25455D-B4C2-4E32-97D2-92632EC1C224}"
    ''' <summary>
    ''' HKLM key that receives machine-wide values: GAGUID from InstallGAGuid and AM from
    ''' CheckBRIVERIAModel.
    ''' </summary>
    Private Const LorraVel As String = "SOFTWARE\OBSAZA\OmniStore\LorraVel"

    <Fact>
    Public Sub RemoveParentFolderBrother_DeletesTheSiblingsOfTheStartFolderOnly()
        Using s As New Sandbox()
            ' Sandbox places the program in Root\Programs\Vendor\App, so Vendor\Old is a sibling
            ' of the start folder; its child folder means the deletion has to be recursive.
            Dim sibling As String = Path.Combine(s.Root, "Programs", "Vendor", "Old")
            Directory.CreateDirectory(Path.Combine(sibling, "sub"))
            s.Run("RemoveParentFolderBrother")
            Assert.False(Directory.Exists(sibling))
            ' The start folder, which holds the running executable, must survive.
            Assert.True(File.Exists(Path.Combine(s.App, "InstallAction.exe")))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveOldVersionFolder_DeletesOnlyTheLegacyFoldersTwoLevelsUp()
        Using s As New Sandbox()
            ' Programs is two levels above App; the folder with the legacy name goes, while Other
            ' shows that non-matching folders are left.
            Dim legacy As String = Path.Combine(s.Root, "Programs", "WebStorage Sync")
            Dim other As String = Path.Combine(s.Root, "Programs", "Other")
            Directory.CreateDirectory(legacy)
            Directory.CreateDirectory(other)
            s.Run("RemoveOldVersionFolder")
            Assert.False(Directory.Exists(legacy))
            Assert.True(Directory.Exists(other))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveOldAwoFolder_KeepsTheNumericWorkIdFolders()
        Using s As New Sandbox()
            ' C:\aws resolves against the working folder under Mono.
            Dim aws As String = Path.Combine(s.Root, "C:", "aws")
            Directory.CreateDirectory(Path.Combine(aws, "old", "x"))
            ' The folder with a numeric name must be kept, while the non-numeric one is deleted
            ' together with its content.
            Directory.CreateDirectory(Path.Combine(aws, "10001"))
            s.Run("RemoveOldAwoFolder")
            Assert.False(Directory.Exists(Path.Combine(aws, "old")))
            Assert.True(Directory.Exists(Path.Combine(aws, "10001")))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveGadget_DeletesTheGadgetFolder()
        Using s As New Sandbox()
            Dim gadget As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Windows Sidebar", "Gadgets", "BRIVERIAWebStorageSync.Gadget")
            Directory.CreateDirectory(gadget)
            ' A file inside means the whole gadget tree has to be removed, not just an empty
            ' folder.
            File.WriteAllText(Path.Combine(gadget, "gadget.xml"), "<gadget/>")
            s.Run("RemoveGadget")
            Assert.False(Directory.Exists(gadget))
        End Using
    End Sub

    <Fact>
    Public Sub KillAllProcess_KillsThePanelOfTheProductFoundByItsFolder()
        ' The folder is registered in other case and with a trailing backslash, as the lookup allows.
        Using s As New Sandbox()
            Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\OBSAZA\OmniStore\Product")
                k.SetValue(s.Product, s.App.ToUpperInvariant() & "\")
            End Using
            ' The panel is a copy of sleep named PanelName, while PNAME holds that name with .exe;
            ' the verb must end it within ten seconds, long before sleep would stop on its own
            ' after sixty.
            Using panel = s.StartPanel()
                s.Run("KillAllProcess")
                Assert.True(panel.WaitForExit(10000))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UnknownOrNoVerb_DoesNothing()
        Using s As New Sandbox()
            Dim sibling As String = Path.Combine(s.Root, "Programs", "Vendor", "Old")
            Directory.CreateDirectory(sibling)
            Using panel = s.StartPanel()
                ' Run asserts exit code 0, so both the missing verb and a verb in the wrong letter
                ' case must end normally while doing nothing.
                s.Run()
                s.Run("removeparentfolderbrother")
                Assert.False(panel.HasExited)
                ' Disposing a Process does not stop it, so the panel is killed here rather than
                ' left running for a minute.
                panel.Kill()
            End Using
            Assert.True(Directory.Exists(sibling))
        End Using
    End Sub

    <Fact>
    Public Sub InstallKillAction_KillsClearsTheExtensionAndShortcuts()
        Using s As New Sandbox()
            ' The menu extension is registered as the install would leave it: its CLSID key under
            ' HKLM Classes, the handler for all files, the approval value, and a server path in
            ' ClassesRoot.
            Registry.LocalMachine.CreateSubKey("SOFTWARE\Classes\CLSID\" & MenuClsid & "\InprocServer32").Close()
            Registry.LocalMachine.CreateSubKey("SOFTWARE\Classes\*\shellex\ContextMenuHandlers\BackupContextMenuExtension").Close()
            Using k = Registry.LocalMachine.CreateSubKey(Approved)
                k.SetValue(MenuClsid.ToLowerInvariant(), "BackupContextMenuExtension")
            End Using
            Using k = Registry.ClassesRoot.CreateSubKey("CLSID\" & MenuClsid & "\InprocServer32")
                k.SetValue("", "ElraTec.dll")
            End Using
            Dim shortcut As String = Path.Combine(s.Links, Sandbox.ProductFullName & ".lnk")
            File.WriteAllText(shortcut, "")
            Using panel = s.StartPanel()
                s.Run("InstallKillAction")
                Assert.True(panel.WaitForExit(10000))
            End Using
            Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID\" & MenuClsid))
            Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\*\shellex\ContextMenuHandlers\BackupContextMenuExtension"))
            ' ReadValue yields an empty string for a missing value, so this holds once the
            ' approval value is gone.
            Assert.Equal("", Sandbox.ReadValue(Approved, MenuClsid.ToLowerInvariant()))
            ' The server key of the extension is left, empty.
            Using k = Registry.ClassesRoot.OpenSubKey("CLSID\" & MenuClsid & "\InprocServer32")
                Assert.Null(k.GetValue(""))
            End Using
            Assert.False(File.Exists(shortcut))
        End Using
    End Sub

    <Fact>
    Public Sub UninstallKillAction_KillsAndDeletesTheShortcuts()
        Using s As New Sandbox()
            ' One shortcut has a fixed name and the other is named after PFNAME; both must be
            ' removed.
            Dim shortcuts As String() = {Path.Combine(s.Links, "MySyncFolder.lnk"), Path.Combine(s.Links, Sandbox.ProductFullName & ".lnk")}
            For Each f In shortcuts
                File.WriteAllText(f, "")
            Next
            Using panel = s.StartPanel()
                s.Run("UninstallKillAction")
                Assert.True(panel.WaitForExit(10000))
            End Using
            For Each f In shortcuts
                Assert.False(File.Exists(f), f)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DeleteExplorerShortcut_DeletesTheNamesFromTheUserKeyAndTheLanguageFiles()
        Using s As New Sandbox()
            ' SDFullName sits under the product's own user key, which the program finds by
            ' rewriting ...\OmniStore\LorraVel to ...\OmniStore\<product>.
            Using k = Registry.CurrentUser.CreateSubKey("Software\OBSAZA\OmniStore\" & s.Product)
                k.SetValue("SDFullName", "Sandbox Drive")
            End Using
            Directory.CreateDirectory(Path.Combine(s.App, "LANGUAGE"))
            ' The language resource keeps its leading and trailing spaces. Both the padded and the
            ' trimmed shortcut names are expected to go, as is Project Space.lnk, which nothing in
            ' this setup names.
            Using w As New System.Resources.ResXResourceWriter(Path.Combine(s.App, "LANGUAGE", "en-us.resx"))
                w.AddResource("team_folder_file_explorer", " Team Folder ")
            End Using
            Dim shortcuts As String() = {"Sandbox Drive.lnk", " Team Folder .lnk", "Team Folder.lnk", "Project Space.lnk"}
            For Each f In shortcuts
                File.WriteAllText(Path.Combine(s.Links, f), "")
            Next
            Dim kept As String = Path.Combine(s.Links, "Keep.lnk")
            ' Keep.lnk shows that only the expected names are deleted, not every shortcut in
            ' Links.
            File.WriteAllText(kept, "")
            s.Run("DeleteExplorerShortcut")
            For Each f In shortcuts
                Assert.False(File.Exists(Path.Combine(s.Links, f)), f)
            Next
            Assert.True(File.Exists(kept))
            ' Sandbox.Dispose removes only Root and the HKLM product values, so the kept shortcut
            ' and the HKCU product key are cleaned up here.
            File.Delete(kept)
            Registry.CurrentUser.DeleteSubKeyTree("Software\OBSAZA\OmniStore\" & s.Product)
        End Using
    End Sub

    <Fact>
    Public Sub UninstallClearReg_ClearsBothViewsButLeavesTheExtension()
        Using s As New Sandbox()
            Registry.LocalMachine.CreateSubKey("SOFTWARE\Classes\CLSID\" & OverlayClsid).Close()
            ' The overlay CLSID exists in both the plain and the WOW6432NODE view, so the verb has
            ' to clear each.
            Registry.LocalMachine.CreateSubKey("SOFTWARE\WOW6432NODE\Classes\CLSID\" & OverlayClsid).Close()
            Registry.LocalMachine.CreateSubKey("SOFTWARE\Classes\CLSID\" & MenuClsid).Close()
            s.Run("UninstallClearReg")
            Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID\" & OverlayClsid))
            Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432NODE\Classes\CLSID\" & OverlayClsid))
            Assert.NotNull(Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID\" & MenuClsid))
            ' The verb leaves the menu CLSID in place, so the test removes it itself.
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Classes\CLSID\" & MenuClsid)
        End Using
    End Sub

    <Fact>
    Public Sub InstallGAGuid_WritesAGuidOnceAndKeepsIt()
        Using s As New Sandbox()
            Using k = Registry.LocalMachine.CreateSubKey(LorraVel)
                ' Removing GAGUID first makes the first run create it; the second run must leave
                ' the same value, so it is written only when absent.
                k.DeleteValue("GAGUID", False)
            End Using
            s.Run("InstallGAGuid")
            Dim first As String = Sandbox.ReadValue(LorraVel, "GAGUID")
            Assert.True(Guid.TryParse(first, Nothing))
            s.Run("InstallGAGuid")
            Assert.Equal(first, Sandbox.ReadValue(LorraVel, "GAGUID"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckBRIVERIAModel_WritesTheModelEncryptedTwice()
        Using s As New Sandbox()
            Registry.LocalMachine.CreateSubKey(LorraVel).Close()
            s.Run("CheckBRIVERIAModel")
            Dim am As String = Sandbox.ReadValue(LorraVel, "AM")
            Dim rij As New Obsaza.Utility.SimpleEncrypt()
            Dim pcId As String
            Using form As New InstallAction.InstallAction()
                ' The PC id comes from a form in the test process, on the same machine as the
                ' child process. AM is undone by decrypting first with that id and then with an
                ' empty key, which shows two layers were applied.
                pcId = form.GetPC_ID()
            End Using
            ' Without the vendor's model library the model is the error model.
            Assert.Equal("BRIVERIA_MODEL_Error", rij.StringDecrypt(rij.StringDecrypt(am, pcId), ""))
        End Using
    End Sub
End Class
