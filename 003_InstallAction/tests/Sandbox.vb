''' <summary>
''' An install folder for the program, registered under a product name of its own, inside a
''' throw-away folder tree: &lt;root&gt;\Programs\Vendor\App. The program is started from there the way
''' the setup starts it, and the tree and the product entry are removed afterwards.
''' </summary>
Public Class Sandbox
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly App As String
    Public ReadOnly Product As String = "IA003Test" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Public ReadOnly PanelName As String = "ia003p" & Guid.NewGuid().ToString("N").Substring(0, 6)
    Public Const ProductFullName As String = "Sandbox Product"
    Public ReadOnly Home As String = Environment.GetEnvironmentVariable("HOME")
    Public ReadOnly Links As String = Path.Combine(Path.GetDirectoryName(Environment.GetEnvironmentVariable("HOME")), "Links")

    Public Sub New(Optional ByVal registeredFolder As String = Nothing)
        Root = Path.Combine(Path.GetTempPath(), "ia003-" & Guid.NewGuid().ToString("N"))
        App = Path.Combine(Root, "Programs", "Vendor", "App")
        Directory.CreateDirectory(App)
        Directory.CreateDirectory(Links)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each f In Directory.GetFiles(bin)
            Dim name As String = Path.GetFileName(f)
            If name.StartsWith("InstallAction.exe") OrElse name = "obsaZaDLL.dll" OrElse (name.StartsWith("System.") AndAlso name.EndsWith(".dll")) Then
                File.Copy(f, Path.Combine(App, name))
            End If
        Next
        Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\OBSAZA\OmniStore\Product")
            k.SetValue(Product, If(registeredFolder, App))
        End Using
        SetProductValue("WORKID", "3")
        SetProductValue("PNAME", PanelName & ".exe")
        SetProductValue("PFNAME", ProductFullName)
        SetProductValue("SNAME", "ia003service.exe")
    End Sub

    Private Sub SetProductValue(ByVal subKey As String, ByVal value As String)
        Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\OBSAZA\OmniStore\Product\" & subKey)
            k.SetValue(Product, value)
        End Using
    End Sub

    ''' <summary>Runs InstallAction.exe with the given arguments from the install folder; returns its exit code.</summary>
    Public Function Run(ByVal ParamArray args() As String) As Integer
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(App, "InstallAction.exe") & """ " & String.Join(" ", args))
        info.UseShellExecute = False
        info.WorkingDirectory = Root
        info.RedirectStandardError = True
        Using p = Process.Start(info)
            Dim errors As String = p.StandardError.ReadToEnd()
            Assert.True(p.WaitForExit(120000), "InstallAction did not end")
            Assert.True(p.ExitCode = 0, errors)
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>Starts a native program under the panel's name (a copy of sleep), as the panel would run.</summary>
    Public Function StartPanel() As Process
        Dim exe As String = Path.Combine(Root, PanelName)
        File.Copy("/bin/sleep", exe)
        Dim info As New ProcessStartInfo(exe, "60")
        info.UseShellExecute = False
        Return Process.Start(info)
    End Function

    ''' <summary>A value of an HKLM key, read through a key that is closed again so that the next read sees what the program wrote.</summary>
    Public Shared Function ReadValue(ByVal keyPath As String, ByVal name As String) As String
        Using k = Registry.LocalMachine.OpenSubKey(keyPath)
            Return If(k Is Nothing, "", CStr(k.GetValue(name, "")))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each subKey In New String() {"", "\WORKID", "\PNAME", "\PFNAME", "\SNAME"}
            Try
                Using k = Registry.LocalMachine.OpenSubKey("SOFTWARE\OBSAZA\OmniStore\Product" & subKey, True)
                    k.DeleteValue(Product, False)
                End Using
            Catch ex As Exception
            End Try
        Next
        Try
            Directory.Delete(Root, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
