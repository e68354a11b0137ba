''' <summary>The rules the verbs rest on, called on the program's own form and cipher.</summary>
Public Class RuleTests

    <Fact>
    Public Sub OpenLocalMachineReg_OnA32BitSystemOpensThePlainPathOnly()
        ' Mono's registry has no "ProgramFilesDir (x86)", so the system counts as 32-bit and the
        ' plain path is opened; the WOW6432Node twin alone is not found.
        Registry.LocalMachine.CreateSubKey("SOFTWARE\IA003Plain").Close()
        Registry.LocalMachine.CreateSubKey("SOFTWARE\WOW6432Node\IA003WowOnly").Close()
        Try
            Using form As New InstallAction.InstallAction()
                Assert.False(form.System_OSPlatformIsX64)
                ' A lower-case path still finds the key created in mixed case; the second lookup
                ' shows the form does not fall back to WOW6432Node when the plain path is missing.
                Assert.NotNull(form.OpenLocalMachineReg("software\ia003plain"))
                Assert.Null(form.OpenLocalMachineReg("SOFTWARE\IA003WowOnly"))
            End Using
        Finally
            ' Clean-up sits in Finally, so both keys leave the machine registry even when an
            ' assertion fails.
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\IA003Plain")
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\WOW6432Node\IA003WowOnly")
        End Try
    End Sub

    <Fact>
    Public Sub DeleteLocalMachineReg_AlsoDeletesTheWow6432NodeTwin()
        Registry.LocalMachine.CreateSubKey("SOFTWARE\IA003Twin\Sub").Close()
        ' The twin uses WOW6432NODE in upper case, and each tree holds a child key, so the delete
        ' must remove whole subtrees in both views.
        Registry.LocalMachine.CreateSubKey("SOFTWARE\WOW6432NODE\IA003Twin\Sub").Close()
        Using form As New InstallAction.InstallAction()
            form.DeleteLocalMachineReg("SOFTWARE\IA003Twin")
        End Using
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\IA003Twin"))
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432NODE\IA003Twin"))
    End Sub

    <Fact>
    Public Sub CheckBriveriaModel_IsTheErrorModelWithoutTheVendorLibrary()
        Using form As New InstallAction.InstallAction()
            ' The check returns the error value rather than throwing when the model library is
            ' absent, so a bare form is enough.
            Assert.Equal(InstallAction.InstallAction.BriveriaModel.BRIVERIA_MODEL_Error, form.CheckBriveriaModel())
        End Using
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("0123456789ABCDEF")>
    Public Sub CRijndael_RoundTrips(ByVal key As String)
        Dim rij As New InstallAction.CRijndael()
        Dim cipher As String = rij.StringEncrypt("BRIVERIA_MODEL_Desktop ü", key)
        Assert.NotEqual("BRIVERIA_MODEL_Desktop ü", cipher)
        Assert.Equal("BRIVERIA_MODEL_Desktop ü", rij.StringDecrypt(cipher, key))
        ' Decrypting with a key one character longer must throw; any exception type passes.
        Assert.ThrowsAny(Of Exception)(Function() rij.StringDecrypt(cipher, key & "x"))
    End Sub
End Class
