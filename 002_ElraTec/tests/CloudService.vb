Imports Obsaza.Utility

''' <summary>
''' The cloud-service stand-in (stubs/CloudService) on a free port, with the product's user as its
''' account, its certificate trusted for this run's HOME. Calls() holds the calls it answered
''' ("POST /member/requesttoken/ 0": method, path, status).
''' </summary>
Public Class CloudService
    Implements IDisposable

    Public Const Password As String = "secret002"
    Public ReadOnly Url As String
    Private ReadOnly data As String = Path.Combine(Path.GetTempPath(), "elratec002-cs-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly proc As New Process()
    Private ReadOnly lines As New List(Of String)

    Public Sub New()
        Dim dll As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/CloudService/bin/Debug/net10.0/CloudService.dll"))
        proc.StartInfo = New ProcessStartInfo("dotnet", """" & dll & """ --data """ & data & """ --port 0 --account " & Product.UserId & ":" & Password)
        proc.StartInfo.UseShellExecute = False
        proc.StartInfo.RedirectStandardOutput = True
        Dim ready As New Threading.ManualResetEvent(False)
        Dim readyLine As String = ""
        AddHandler proc.OutputDataReceived,
            Sub(sender, e)
                If e.Data Is Nothing Then Return
                SyncLock lines
                    lines.Add(e.Data)
                End SyncLock
                If e.Data.StartsWith("CloudService ready") Then
                    readyLine = e.Data
                    ready.Set()
                End If
            End Sub
        proc.Start()
        proc.BeginOutputReadLine()
        If Not ready.WaitOne(60000) Then Throw New InvalidOperationException("the cloud-service stand-in did not start")
        Url = Text.RegularExpressions.Regex.Match(readyLine, "https://127\.0\.0\.1:(\d+)").Value
        Dim certSync = Process.Start("cert-sync", "--quiet --user """ & readyLine.Substring(readyLine.IndexOf(" cert ") + 6).Trim() & """")
        certSync.WaitForExit()
    End Sub

    ''' <summary>The product's user signed in against the service, as the panel leaves it (USERPASSWORD: the MD5 hex of the password).</summary>
    Public Sub SignIn(ByVal p As Product)
        Dim enc As New SimpleEncrypt()
        Dim md5 As String = String.Concat(Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(Password)).Select(Function(b) b.ToString("x2")))
        p.SetValue("", "USERPASSWORD", "Encrypt:" & enc.StringEncrypt(enc.StringEncrypt(md5), obsaZaDLL.PublicFunction.GetNewPF("200809170900", p.App).GetPC_ID()))
        p.SetValue("", "serviceGatewayURL", Url)
    End Sub

    Public Function Calls() As String()
        SyncLock lines
            Return lines.ToArray()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        proc.Kill()
        proc.WaitForExit(10000)
        If Directory.Exists(data) Then Directory.Delete(data, True)
    End Sub
End Class
