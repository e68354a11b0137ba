Imports LogicNP.EZShellExtensions
Imports Obsaza.Utility

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<CollectionDefinition("Product")>
Public Class ProductCollection
    Implements ICollectionFixture(Of Product)
End Class

''' <summary>
''' One installed product for the whole run (the extension reads the product list once), under a
''' name and folders of its own: the HKLM Product entry, its language file, and a user signed in
''' the way the panel leaves it in HKCU. Reset() brings the user's settings back to that state.
''' Rules and mirror files are written as the sync program writes them.
''' </summary>
Public Class Product
    Implements IDisposable

    Public Const UserId As String = "u002"
    ''' <summary>The product's name in the menu, from the language file that ships beside the sync program.</summary>
    Public Const Caption As String = "WebStorage"
    ''' <summary>Where the solution's projects are built (this is its folder bin/Debug/net48).</summary>
    Public Shared ReadOnly Built As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
    Public ReadOnly Name As String = "ElraTec002" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Public ReadOnly WorkId As String = "2" & New Random().Next(10000000, 99999999).ToString()
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "elratec002-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly App As String
    Public ReadOnly Base As String
    Public ReadOnly Mirror As String
    ''' <summary>The product's sync program (HKLM Product\SNAME, without ".exe"): a native program, so that another process finds it by its name.</summary>
    Public ReadOnly Service As String

    ' A run that was killed leaves its product entries, and the extension would offer its menu for
    ' that product's signed-in user too: such entries go before this run's product is made.
    Shared Sub New()
        Using products = Registry.LocalMachine.OpenSubKey("SOFTWARE\OBSAZA\OmniStore\Product")
            If products IsNot Nothing Then
                For Each stale In products.GetValueNames().Where(Function(n) n.StartsWith("ElraTec002"))
                    Forget(stale)
                Next
            End If
        End Using
    End Sub

    Private Shared Sub Forget(ByVal name As String)
        For Each subKey In {"", "\WORKID", "\SNAME", "\PNAME", "\PFNAME"}
            Using k = Registry.LocalMachine.OpenSubKey("SOFTWARE\OBSAZA\OmniStore\Product" & subKey, True)
                If k IsNot Nothing Then k.DeleteValue(name, False)
            End Using
        Next
        Registry.CurrentUser.DeleteSubKeyTree("Software\OBSAZA\OmniStore\" & name, False)
    End Sub

    Public Sub New()
        App = Path.Combine(Root, "app")
        Service = "e2svc" & Name.Substring(Name.Length - 8)
        Base = "Software\OBSAZA\OmniStore\" & Name
        Mirror = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) & ":\aws\" & WorkId
        Directory.CreateDirectory(Path.Combine(App, "LANGUAGE"))
        For Each d In {"backup", "sync", "team", "biz", "other"}
            Directory.CreateDirectory(Path.Combine(Root, d))
        Next
        File.Copy(Path.Combine(Built, "004_RalvoRio", "src", "bin", "Debug", "net48", "LANGUAGE", "en-us.resx"), Path.Combine(App, "LANGUAGE", "en-us.resx"))
        Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\OBSAZA\OmniStore\Product")
            k.SetValue(Name, App)
        End Using
        Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\OBSAZA\OmniStore\Product\WORKID")
            k.SetValue(Name, WorkId)
        End Using
        Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\OBSAZA\OmniStore\Product\SNAME")
            k.SetValue(Name, Service & ".exe")
        End Using
        ' The programs the extension starts from the install folder note each start in started.log:
        ' the sync program runs on a copy of the shell named after it, the others end at once.
        File.Copy("/bin/sh", Path.Combine(App, Service))
        WriteProgram(Service & ".exe", "#!" & Path.Combine(App, Service), "exec >/dev/null 2>&1 </dev/null", "for i in $(seq 600); do sleep 1; done")
        For Each program In {"ASUSWSBackup.exe", "ASUSWSMySyncFolder.exe", "BriveriaWSBigPacker.exe"}
            WriteProgram(program, "#!/bin/sh")
        Next
        Reset()
    End Sub

    Private Sub WriteProgram(ByVal name As String, ByVal ParamArray lines() As String)
        Dim log As String = """" & Path.Combine(App, "started.log") & """"
        File.WriteAllText(Path.Combine(App, name), String.Join(Microsoft.VisualBasic.ControlChars.Lf, {lines(0), "echo ""$(basename ""$0"") $*"" >> " & log}.Concat(lines.Skip(1))) & Microsoft.VisualBasic.ControlChars.Lf)
        Process.Start("chmod", "+x """ & Path.Combine(App, name) & """").WaitForExit()
    End Sub

    ''' <summary>The programs started from the install folder since Reset, each with its arguments ("BriveriaWSBigPacker.exe TASKID"), once there are atLeast (or after 5 s).</summary>
    Public Function Started(Optional ByVal atLeast As Integer = 0) As String()
        Dim log As String = Path.Combine(App, "started.log")
        For n As Integer = 1 To 100
            If n = 100 OrElse File.Exists(log) AndAlso File.ReadAllLines(log).Length >= atLeast Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Return If(File.Exists(log), File.ReadAllLines(log), New String() {})
    End Function

    ''' <summary>Starts the sync program, as the panel does.</summary>
    Public Function StartService() As Process
        Dim info As New ProcessStartInfo(Path.Combine(App, Service & ".exe"))
        info.WorkingDirectory = App
        info.UseShellExecute = False
        Dim proc As Process = Process.Start(info)
        Started(1)
        Return proc
    End Function

    ''' <summary>The running sync programs (Mono names the processes it started itself by their full path).</summary>
    Public Function Services() As Process()
        Return Process.GetProcesses().Where(
            Function(x)
                Try
                    Return x.ProcessName = Service OrElse x.ProcessName = Path.Combine(App, Service)
                Catch
                    Return False
                End Try
            End Function).ToArray()
    End Function

    Private Sub StopServices()
        For Each running In Services()
            running.Kill()
            running.WaitForExit(10000)
        Next
    End Sub

    Public Sub WriteLanguage(ByVal language As String, ByVal texts As Dictionary(Of String, String))
        Using w As New System.Resources.ResXResourceWriter(Path.Combine(App, "LANGUAGE", language & ".resx"))
            For Each t In texts
                w.AddResource(t.Key, t.Value)
            Next
        End Using
    End Sub

    ''' <summary>A path in the product's folder tree.</summary>
    Public Function Item(ByVal ParamArray parts() As String) As String
        Return Path.Combine({Root}.Concat(parts).ToArray())
    End Function

    ''' <summary>A new file at Item(parts).</summary>
    Public Function NewFile(ByVal ParamArray parts() As String) As String
        Dim f As String = Item(parts)
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.WriteAllText(f, "data")
        Return f
    End Function

    ''' <summary>The user signed in as the panel leaves it (USERID "Encrypt:" + the id encrypted twice, the second time keyed by the PC id), the backup wizard done, the sync, team and business folders set.</summary>
    Public Sub Reset()
        Registry.CurrentUser.DeleteSubKeyTree(Base, False)
        Dim enc As New SimpleEncrypt()
        Dim pcId As String = obsaZaDLL.PublicFunction.GetNewPF("200809170900", App).GetPC_ID()
        SetValue("", "USERID", "Encrypt:" & enc.StringEncrypt(enc.StringEncrypt(UserId), pcId))
        SetValue("", "USERPASSWORD", "Encrypt:" & enc.StringEncrypt(enc.StringEncrypt("0123abcd"), pcId))
        ' A closed port: the service can't be reached, so the package allows no file-type exclusions.
        SetValue("", "serviceGatewayURL", "https://127.0.0.1:1")
        SetValue("\" & UserId & "\BackupSetting", "BackupWizardHadRun", "1")
        SetValue("\" & UserId & "\BackupSetting", "MySyncFolderPath", Item("sync") & "\")
        SetValue("\" & UserId & "\BackupSetting", "MyTeamFolderPath", Item("team"))
        SetValue("\" & UserId & "\BackupSetting\Business", "MyBusinessFolderPath", Item("biz"))
        SetValue("\" & UserId & "\BackupRule", Item("backup"), "0")
        If Directory.Exists(Mirror) Then Directory.Delete(Mirror, True)
        StopServices()
        File.Delete(Path.Combine(App, "started.log"))
        Directory.Delete(Item("sync"), True)
        Directory.CreateDirectory(Item("sync"))
    End Sub

    ''' <summary>A value under BASE + subKey, as the programs write it.</summary>
    Public Sub SetValue(ByVal subKey As String, ByVal name As String, ByVal value As String)
        Using k = Registry.CurrentUser.CreateSubKey(Base & subKey)
            k.SetValue(name, value)
        End Using
    End Sub

    Public Function GetValue(ByVal subKey As String, ByVal name As String) As String
        Using k = Registry.CurrentUser.OpenSubKey(Base & subKey)
            Return If(k Is Nothing, Nothing, CStr(k.GetValue(name)))
        End Using
    End Function

    Public Function ValueNames(ByVal subKey As String) As String()
        Using k = Registry.CurrentUser.OpenSubKey(Base & subKey)
            If k Is Nothing Then Return New String() {}
            ' Mono's registry lists value names in no fixed order.
            Dim names As String() = k.GetValueNames()
            Array.Sort(names, StringComparer.Ordinal)
            Return names
        End Using
    End Function

    ''' <summary>A value of an item in its parent's mirror file, written as the sync program's setMirrorValue writes it (the parent in its '\' form).</summary>
    Public Sub SetMirrorValue(ByVal section As String, ByVal itemPath As String, ByVal value As String)
        Dim parent As String = Directory.GetParent(itemPath).FullName.Replace("/"c, "\"c)
        Dim info As String = MirrorFile(itemPath)
        If Not File.Exists(info) Then
            Directory.CreateDirectory(Path.GetDirectoryName(info))
            File.WriteAllBytes(info, New Byte() {255, 254})
        End If
        Dim ini As New IniFile(info)
        If ini.IniReadValue("PATHKEY", "PATHKEY") = "" Then ini.IniWriteValue("PATHKEY", "PATHKEY", Escape(parent) & "\")
        ini.IniWriteValue(section, Escape(Path.GetFileName(itemPath)), value)
    End Sub

    Public Function MirrorValue(ByVal section As String, ByVal itemPath As String) As String
        Return New IniFile(MirrorFile(itemPath)).IniReadValue(section, Escape(Path.GetFileName(itemPath)))
    End Function

    Private Function MirrorFile(ByVal itemPath As String) As String
        Dim key As String = Directory.GetParent(itemPath).FullName.Replace("/"c, "\"c).Replace(":", "")
        If key.Length > 150 Then key = Convert.ToString(CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(key.Substring(0, 100).ToLower()))) & "_" & key.Substring(100)
        Return Mirror & "\" & key & "\.awo\" & UserId & "_-10000_info.eeesync"
    End Function

    Private Shared Function Escape(ByVal text As String) As String
        Return text.Replace("=", "*?").Replace("[", "*<").Replace("]", "*>")
    End Function

    ''' <summary>The file manager's menu for paths, as the framework builds it with the extension.</summary>
    Public Shared Function Menu(ByVal paths() As String, Optional ByVal flags As Integer = 0) As ShellMenu
        Dim extension = ContextMenuExtension.Create(GetType(ElraTec.FileSystemBrowser.BackupContextMenuExtension.BackupContextMenuExtension))
        Dim m As New ShellMenu()
        m.AddItem("Open", "open", "")
        Return extension.QueryContextMenu(paths, m, flags)
    End Function

    ''' <summary>The product's item in menu, Nothing when it has none.</summary>
    Public Shared Function ProductItem(ByVal m As ShellMenu) As ShellMenuItem
        For i As Integer = 0 To m.ItemCount - 1
            If m.GetItem(i).Caption = Caption Then Return m.GetItem(i)
        Next
        Return Nothing
    End Function

    ''' <summary>The verbs of the product's submenu for paths (a disabled one with "-" in front), Nothing without the product's item.</summary>
    Public Shared Function Verbs(ByVal paths() As String, Optional ByVal flags As Integer = 0) As String()
        Dim item = ProductItem(Menu(paths, flags))
        If item Is Nothing Then Return Nothing
        Dim result As New List(Of String)
        For i As Integer = 0 To item.SubMenu.ItemCount - 1
            Dim s = item.SubMenu.GetItem(i)
            If Not s.Separator Then result.Add(If(s.Enabled, "", "-") & s.Verb)
        Next
        Return result.ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopServices()
        Forget(Name)
        If Directory.Exists(Mirror) Then Directory.Delete(Mirror, True)
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub
End Class
