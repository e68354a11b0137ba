Imports System.Xml

''' <summary>
''' What the verbs hand to the sync program (004_RalvoRio), run end to end: the product's install
''' folder holds RalvoRio.exe, the panel stand-in signs the user in against the cloud-service
''' stand-in, the example runs the verbs as the file manager does, and the sync program that
''' BackThisNow starts from the install folder uploads the target.
''' </summary>
Public Class HandOverTests
    Implements IClassFixture(Of CloudService)
    Private ReadOnly service As CloudService

    Public Sub New(ByVal cloud As CloudService)
        service = cloud
    End Sub

    ''' <summary>Runs a program with mono; its output is not read, as the sync program BackThisNow starts would hold it open.</summary>
    Private Shared Sub Mono(ByVal exe As String, ByVal arguments As String)
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments)
        info.UseShellExecute = False
        Using proc = Process.Start(info)
            Assert.True(proc.WaitForExit(60000))
            Assert.Equal(0, proc.ExitCode)
        End Using
    End Sub

    ''' <summary>The names in a folder of the user's on the service.</summary>
    Private Function Browse(ByVal api As obsaZaDLL.ServerAPI, ByVal folderID As String) As String()
        Dim request = CType(Net.WebRequest.Create(service.Url & "/folder/browse/"), Net.HttpWebRequest)
        request.Method = "POST"
        Dim body As Byte() = Text.Encoding.UTF8.GetBytes("<browse><token>" & api.Token(1) & "</token><folderid>" & folderID & "</folderid></browse>")
        Using s = request.GetRequestStream()
            s.Write(body, 0, body.Length)
        End Using
        Dim doc As New XmlDocument()
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            doc.LoadXml(reader.ReadToEnd())
        End Using
        Return doc.SelectNodes("browse/file/display").Cast(Of XmlNode)().Select(Function(n) Text.Encoding.UTF8.GetString(Convert.FromBase64String(n.InnerText))).ToArray()
    End Function

    <Fact>
    Public Sub BackThisAndBackThisNow_TheSyncProgramUploadsTheTarget()
        Using p As New Product()
            Try
                ' The sync program in the install folder (its language file is there already).
                Dim program As String = Path.Combine(Product.Built, "004_RalvoRio", "src", "bin", "Debug", "net48")
                For Each f In Directory.GetFiles(program)
                    IO.File.Copy(f, Path.Combine(p.App, Path.GetFileName(f)))
                Next
                Mono(Path.Combine(Product.Built, "stubs", "Panel", "bin", "Debug", "net48", "Panel.exe"), String.Join(" ", {"--product", p.Name, "--program-folder", p.App,
                    "--workid", p.WorkId, "--account", Product.UserId, "--password", CloudService.Password, "--sync-folder", p.Item("sync"), "--service", service.Url}))
                ' The gateway the sync program keeps from an earlier sign-in: the extension offers its items only then.
                p.SetValue("", "serviceGatewayURL", service.Url)
                ' This computer's backup folder, and a file of the folder the target is in backed up there before.
                Dim pf = obsaZaDLL.PublicFunction.GetNewPF("200809170900", p.App)
                Dim api = obsaZaDLL.ServerAPI.GetServerAPI(pf, True, service.Url)
                Dim computer As String = api.API_Initbackup(pf.Backup_RootFolderID, pf.PC_Name, False)
                pf.EnableBackupFolder(computer, pf.PC_Name)
                Dim target As String = p.NewFile("other", "now.txt")
                p.SetMirrorValue("FOLDER_ID", p.Item("other"), computer)

                Dim example As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElraTecExample.exe")
                ' Each verb must be an item of the target's menu: the example ends 1 without it.
                Mono(example, """" & target & """ --verb BackThis")
                Mono(example, """" & target & """ --verb BackThisNow")

                For i As Integer = 1 To 100
                    If Browse(api, computer).Contains("now.txt") Then Exit For
                    Threading.Thread.Sleep(200)
                Next
                Assert.Equal({"now.txt"}, Browse(api, computer))
                Assert.Equal("0", p.GetValue("\" & Product.UserId & "\BackupSetting", "HasBackupNowItem"))
                Assert.Empty(p.ValueNames("\" & Product.UserId & "\BackupNow"))
            Finally
                ' The sync program BackThisNow started (a mono process, found by its command line).
                For Each running In Process.GetProcesses()
                    Try
                        Dim commandLine As String = IO.File.ReadAllText("/proc/" & running.Id & "/cmdline")
                        If commandLine.Contains(Path.GetFileName(p.Root)) AndAlso commandLine.Contains("RalvoRio.exe") Then
                            running.Kill()
                            running.WaitForExit(10000)
                        End If
                    Catch
                    End Try
                Next
            End Try
        End Using
    End Sub
End Class
