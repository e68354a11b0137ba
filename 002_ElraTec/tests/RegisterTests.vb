''' <summary>Registering the extension through the framework, and the setup helper (003) clearing it.</summary>
<Collection("Product")>
Public Class RegisterTests
    Private Const Clsid As String = "{B1B96B20-DA1D-4A3C-92C1-7229B32F2326}"
    ''' <summary>
    ''' ApprovedValue looks under this key for a value named by the lowercased Clsid.
    ''' </summary>
    Private Const Approved As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved"
    ''' <summary>
    ''' The handler key for all file-system objects; the test only checks that Register creates it
    ''' under HKLM Classes and UnRegister removes it.
    ''' </summary>
    Private Const Handler As String = "AllFileSystemObjects\shellex\ContextMenuHandlers\BackupContextMenuExtension"
    Private ReadOnly t As Type = GetType(ElraTec.FileSystemBrowser.BackupContextMenuExtension.BackupContextMenuExtension)

    Private Shared Function Exists(ByVal root As RegistryKey, ByVal path As String) As Boolean
        Using k = root.OpenSubKey(path)
            Return k IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Gives Nothing both when the Approved key is absent and when it holds no value for the class.
    ''' </summary>
    Private Shared Function ApprovedValue() As Object
        Using k = Registry.LocalMachine.OpenSubKey(Approved)
            Return If(k Is Nothing, Nothing, k.GetValue(Clsid.ToLowerInvariant()))
        End Using
    End Function

    ''' <summary>Runs the setup helper with verb, as the setup does.</summary>
    Private Shared Sub RunInstallAction(ByVal verb As String)
        ' The helper runs under mono from the test output folder with the verb as its only
        ' argument, and must end with 0 within two minutes.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstallAction.exe") & """ " & verb)
        info.UseShellExecute = False
        Using proc = Process.Start(info)
            Assert.True(proc.WaitForExit(120000))
            Assert.Equal(0, proc.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub RegisterAndUnRegister_LeaveAndRemoveTheRegistration_AndTheSetupClearsWhatItNames()
        Try
            ElraTec.FileSystemBrowser.BackupContextMenuExtension.BackupContextMenuExtension.Register(t)
            Assert.True(Exists(Registry.LocalMachine, "SOFTWARE\Classes\CLSID\" & Clsid & "\InprocServer32"))
            ' The class key written under HKLM Classes must also be visible through HKCR.
            Assert.True(Exists(Registry.ClassesRoot, "CLSID\" & Clsid & "\InprocServer32"))
            Assert.True(Exists(Registry.LocalMachine, "SOFTWARE\Classes\" & Handler))
            Assert.NotNull(ApprovedValue())

            ElraTec.FileSystemBrowser.BackupContextMenuExtension.BackupContextMenuExtension.UnRegister(t)
            ' UnRegister removes the whole class key, not only InprocServer32.
            Assert.False(Exists(Registry.LocalMachine, "SOFTWARE\Classes\CLSID\" & Clsid))
            Assert.False(Exists(Registry.ClassesRoot, "CLSID\" & Clsid))
            Assert.False(Exists(Registry.LocalMachine, "SOFTWARE\Classes\" & Handler))
            Assert.Null(ApprovedValue())

            ' Registered again so that the setup helper has something to clear.
            ElraTec.FileSystemBrowser.BackupContextMenuExtension.BackupContextMenuExtension.Register(t)
            ' Uninstalling leaves the current extension; installing over it clears its class and approval.
            RunInstallAction("UninstallClearReg")
            Assert.True(Exists(Registry.LocalMachine, "SOFTWARE\Classes\CLSID\" & Clsid))
            RunInstallAction("InstallKillAction")
            Assert.False(Exists(Registry.LocalMachine, "SOFTWARE\Classes\CLSID\" & Clsid))
            Assert.Null(ApprovedValue())
            ' The HKCR key must still exist here, or GetValue would throw; only its Class value
            ' has to be gone.
            Using k = Registry.ClassesRoot.OpenSubKey("CLSID\" & Clsid & "\InprocServer32")
                Assert.Null(k.GetValue("Class"))
            End Using
        Finally
            ' Runs even when an assertion failed, so no registration outlives the test.
            ElraTec.FileSystemBrowser.BackupContextMenuExtension.BackupContextMenuExtension.UnRegister(t)
        End Try
    End Sub
End Class
