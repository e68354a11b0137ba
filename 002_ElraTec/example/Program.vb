Imports LogicNP.EZShellExtensions

''' <summary>
''' Plays the file manager: the shell-extension framework creates the context-menu extension and
''' asks it for its menu for the given paths; the menu is printed (caption, verb, enabled state,
''' submenus). With --verb the item with that verb is run; the extension's worker is a foreground
''' thread, so the program ends only when it has finished.
'''   ElraTecExample.exe PATH... [--verb VERB]
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        Dim paths As New List(Of String)
        Dim verb As String = ""
        Dim i As Integer = 0
        While i < args.Length
            If args(i) = "--verb" AndAlso i + 1 < args.Length Then
                verb = args(i + 1)
                i += 1
            Else
                paths.Add(args(i))
            End If
            i += 1
        End While
        If paths.Count = 0 Then
            Console.Error.WriteLine("usage: ElraTecExample.exe PATH... [--verb VERB]")
            Return 2
        End If

        Dim extension As ContextMenuExtension = ContextMenuExtension.Create(GetType(ElraTec.FileSystemBrowser.BackupContextMenuExtension.BackupContextMenuExtension))
        ' The file manager's own item comes first, as in its real menu.
        Dim menu As New ShellMenu()
        menu.AddItem("Open", "open", "")
        extension.QueryContextMenu(paths.ToArray(), menu, 0)
        PrintMenu(menu, "")

        If verb = "" Then Return 0
        Dim item As ShellMenuItem = FindItem(menu, verb)
        If item Is Nothing Then
            Console.Error.WriteLine("no item with verb " & verb)
            Return 1
        End If
        Console.WriteLine("run " & verb & ": " & extension.InvokeCommand(item).ToString())
        Return 0
    End Function

    Private Sub PrintMenu(ByVal menu As ShellMenu, ByVal indent As String)
        For i As Integer = 0 To menu.ItemCount - 1
            Dim item As ShellMenuItem = menu.GetItem(i)
            If item.Separator Then
                Console.WriteLine(indent & "-----")
            Else
                Console.WriteLine(indent & item.Caption & " [" & item.Verb & "]" & If(item.Enabled, "", " (disabled)"))
            End If
            If item.HasSubMenu Then PrintMenu(item.SubMenu, indent & "    ")
        Next
    End Sub

    Private Function FindItem(ByVal menu As ShellMenu, ByVal verb As String) As ShellMenuItem
        For i As Integer = 0 To menu.ItemCount - 1
            Dim item As ShellMenuItem = menu.GetItem(i)
            If Not item.Separator AndAlso item.Verb = verb Then Return item
            If item.HasSubMenu Then
                Dim found As ShellMenuItem = FindItem(item.SubMenu, verb)
                If found IsNot Nothing Then Return found
            End If
        Next
        Return Nothing
    End Function

End Module
