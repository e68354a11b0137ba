''' <summary>The menu the extension builds through the framework for what the sync program and the panel left.</summary>
<Collection("Product")>
Public Class MenuTests
    ''' <summary>
    ''' The fixture shared by every class in the "Product" collection; test parallelization is off
    ''' for the assembly, so only one test touches it at a time.
    ''' </summary>
    Private ReadOnly p As Product

    ''' <summary>
    ''' xUnit builds a new instance for each test, so Reset puts the user's settings, the mirror
    ''' folder, started.log and the sync folder back before every test.
    ''' </summary>
    Public Sub New(ByVal product As Product)
        p = product
        p.Reset()
    End Sub

    ''' <summary>A file that the sync program uploaded, as its mirror file records it; the captions from the language file that ships beside it.</summary>
    <Theory>
    <InlineData("backup", "ShareUriCopy ViewOldVersion:11:7 StopBackThis BackThisNow MoveToSync")>
    <InlineData("sync", "ShareUriCopy ViewOldVersion:11:7")>
    Public Sub FileWithServerIds_GetsShareAndVersions(ByVal folder As String, ByVal verbs As String)
        Dim file As String = p.NewFile(folder, "docs", "report.pdf")
        ' FILE_ID goes into the mirror file of docs and FOLDER_ID into that of the folder above
        ' it; the ViewOldVersion verb carries both, file id first: 11 and 7 give
        ' ViewOldVersion:11:7.
        p.SetMirrorValue("FILE_ID", file, "11")
        p.SetMirrorValue("FOLDER_ID", p.Item(folder, "docs"), "7")
        Assert.Equal(verbs.Split(" "c), Product.Verbs({file}))
        Dim item = Product.ProductItem(Product.Menu({file}))
        For i As Integer = 0 To item.SubMenu.ItemCount - 1
            ' Separators have no caption; every other item must have found its text in the
            ' en-us.resx copied into the install folder.
            If Not item.SubMenu.GetItem(i).Separator Then Assert.NotEqual("", item.SubMenu.GetItem(i).Caption)
        Next
    End Sub

    ''' <summary>
    ''' The sync row gives SyncFirst alone; skip excludes the file itself, pdf lists the type in
    ''' another case than the file's name, and nowizard marks the backup wizard as not run.
    ''' </summary>
    <Theory>
    <InlineData("other", "", "BackThis MoveToSync")>
    <InlineData("sync", "", "SyncFirst")>
    <InlineData("backup", "skip", "BackThis MoveToSync")>
    <InlineData("backup", "pdf", "StopBackThis MoveToSync")>
    <InlineData("other", "nowizard", "MoveToSync")>
    Public Sub FileMenu_FollowsItsRuleState(ByVal folder As String, ByVal state As String, ByVal verbs As String)
        Dim file As String = p.NewFile(folder, "a.pdf")
        If state = "skip" Then p.SetValue("\" & Product.UserId & "\BackupExcluRule", file, "0")
        If state = "pdf" Then p.SetValue("\" & Product.UserId & "\BackupSetting", "ExcludeFileType", "tmp|PDF")
        If state = "nowizard" Then p.SetValue("\" & Product.UserId & "\BackupSetting", "BackupWizardHadRun", "0")
        Assert.Equal(verbs.Split(" "c), Product.Verbs({file}))
    End Sub

    <Fact>
    Public Sub SeveralTargets_GetOnlyCopyToSync()
        Assert.Equal({"MoveToSync"}, Product.Verbs({p.NewFile("other", "a.txt"), p.NewFile("other", "b.txt")}))
    End Sub

    <Theory>
    <InlineData("signedout")>
    <InlineData("root")>
    <InlineData("lnk")>
    <InlineData("missing")>
    <InlineData("defaultverb")>
    Public Sub NoProductMenu(ByVal which As String)
        Dim target As String = p.NewFile("other", "a.txt")
        Dim flags As Integer = 0
        Select Case which
            Case "signedout" : p.SetValue("", "USERPASSWORD", "")
            Case "root" : target = Path.GetPathRoot(target)
            Case "lnk" : target = p.NewFile("other", "a.lnk")
            Case "missing" : target = p.Item("other", "gone.txt")
            Case "defaultverb" : flags = 2048
        End Select
        ' Each case takes the product's item away entirely, so Verbs returns Nothing; missing is a
        ' path that is never created, and defaultverb keeps the file but passes flags 2048.
        Assert.Null(Product.Verbs({target}, flags))
    End Sub

    <Fact>
    Public Sub LockedComputer_DisablesTheItems()
        ' With PC226 set, BackThis stays in the submenu but disabled (the "-" from Verbs), while
        ' MoveToSync stays enabled.
        p.SetValue("", "PC226", "1")
        Assert.Equal({"-BackThis", "MoveToSync"}, Product.Verbs({p.NewFile("other", "a.pdf")}))
        ' The same with the sign-in remembered.
        p.SetValue("", "Rem_ID_PWD", "1")
        ' NewFile rewrites the same a.pdf, so only the added Rem_ID_PWD value differs from the
        ' first check.
        Assert.Equal({"-BackThis", "MoveToSync"}, Product.Verbs({p.NewFile("other", "a.pdf")}))
    End Sub

    <Fact>
    Public Sub MirrorFile_LongAndEscapedNamesAreFound()
        ' The file's parent path is over 150 characters, so MirrorFile names its folder from the
        ' CRC32 of the first 100 lowercased characters plus the rest; the name a[1]=b.txt is
        ' stored escaped as a*<1*>*?b.txt.
        Dim deep As String = p.Item("backup", New String("d"c, 160))
        Dim file As String = p.NewFile("backup", New String("d"c, 160), "a[1]=b.txt")
        p.SetMirrorValue("FILE_ID", file, "12")
        p.SetMirrorValue("FOLDER_ID", deep, "8")
        Assert.Contains("ViewOldVersion:12:8", Product.Verbs({file}))
    End Sub
End Class
