''' <summary>A verb run the way the file manager runs it: the example program plays the file manager.</summary>
<Collection("Product")>
Public Class VerbTests
    Private ReadOnly p As Product

    Public Sub New(ByVal product As Product)
        p = product
        p.Reset()
    End Sub

    <Fact>
    Public Sub BackThis_AddsTheRuleAndTellsTheSyncProgram()
        Dim file As String = p.NewFile("other", "a.txt")
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElraTecExample.exe") & """ """ & file & """ --verb BackThis")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using proc = Process.Start(info)
            Dim output As String = proc.StandardOutput.ReadToEnd()
            Assert.True(proc.WaitForExit(60000))
            Assert.Equal(0, proc.ExitCode)
            Assert.Contains(Product.Caption & " [" & Product.Caption & "]", output)
            Assert.Contains("    Back this up [BackThis]", output)
        End Using
        Dim user As String = "\" & Product.UserId
        Assert.Equal("0", p.GetValue(user & "\BackupSetting\BackupRule", file))
        Assert.Equal("0", p.GetValue(user & "\BackupRule", file))
        Assert.Equal("1", p.GetValue(user & "\BackupSetting", "BackupEnable"))
        Assert.Equal("1", p.GetValue(user & "\BackupSetting", "DBNeedReload"))
        Assert.Equal("0", p.GetValue("", "SyncOnly"))
        Assert.Equal("Saved", p.GetValue("", "NewPop"))
    End Sub
End Class
