' Runs one install or uninstall cleanup task, chosen by the first command-line argument, from a
' form that hides itself on load and exits as soon as the task returns. Load first calls
' GetWorkIDInfo, which matches the startup folder against the product registry entries to fill the
' product name, full name and panel and service executable names. KillAllProcess,
' DeleteExplorerShortcut and the current-user path rewriting all read those fields, so that call
' has to come first. Local-machine registry access goes through OpenLocalMachineReg and
' DeleteLocalMachineReg, which map SOFTWARE paths to their WOW6432NODE twins. Steps sit in their
' own Try blocks with empty Catch clauses, so a failure skips only that step and the process still
' exits.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Management
Imports Microsoft.Win32

''' <summary>
''' Form whose Load event does all the work; no other entry point is wired up here.
''' </summary>
Public Class InstallAction

    ''' <summary>
    ''' Name of the value under the Product key whose folder data equals WorkFolder; set by
    ''' GetWorkIDInfo and left "" when no entry matches.
    ''' </summary>
    Dim strProductName As String = ""
    ''' <summary>
    ''' Folder of the running executable, used both to find this product in the registry and to
    ''' locate the LANGUAGE resx files.
    ''' </summary>
    Dim WorkFolder As String = System.Windows.Forms.Application.StartupPath

    ''' <summary>
    ''' These four fields are read by GetWorkIDInfo from the WORKID, PNAME, SNAME and PFNAME
    ''' subkeys, each as the value named by strProductName; each one stays "" on its own when its
    ''' read fails.
    ''' </summary>
    Dim strWorkID As String = ""
    Dim strPanelAPFileName As String = ""
    Dim strServiceAPFileName As String = ""
    Dim strProductFullName As String = ""

    ''' <summary>
    ''' Values 1 to 3 match the codes that CheckBriveriaModel reads from GPL_CheckBRIVERIAModels.
    ''' UnKnown and Error are set by this code itself.
    ''' </summary>
    Public Enum BriveriaModel As Integer
        BRIVERIA_MODEL_UnKnown = 0
        BRIVERIA_MODEL_Motherboard = 1
        BRIVERIA_MODEL_Desktop = 2
        BRIVERIA_MODEL_AIO_EBOX = 3
        BRIVERIA_MODEL_Error = 4
    End Enum

    ''' <summary>
    ''' Raw code that only CheckBriveriaModel consumes, converting it to hex text before mapping it
    ''' to BriveriaModel.
    ''' </summary>
    <DllImport("AsProductHelper.dll")> Public Shared Function GPL_CheckBRIVERIAModels() As Long
    End Function

    ''' <summary>
    ''' Two declarations of the same API differ only by buffer type; IniReadValue passes a
    ''' StringBuilder, so VB overload resolution binds its call to this DllImport one and not to the
    ''' String-buffer declaration below.
    ''' </summary>
    <DllImport("kernel32")> Private Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, _
     ByVal lpKeyName As String, ByVal nDefault As String, ByVal _
     lpretrunedstring As StringBuilder, ByVal nSize As Int32, _
     ByVal lpFileName As String) As Int32
    End Function

    Private Declare Auto Function GetPrivateProfileString Lib "KERNEL32.DLL" _
     Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, _
     ByVal lpKeyName As String, ByVal nDefault As String, ByVal _
     lpretrunedstring As String, ByVal nSize As Int32, _
     ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Returns nonzero on success; IniWriteValue turns that into a Boolean.
    ''' </summary>
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" _
     Alias "WritePrivateProfileStringW" _
   (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
     ByVal lpString As String, ByVal lpFilename As String) As Long

    Private Sub InstallAction_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Hidden before any work, so no window appears while the task runs.
            Me.Visible = False
        Catch ex As Exception
        End Try

        Try
            ' Has to run before the dispatch below: the process, shortcut and current-user
            ' registry steps read the product fields it fills.
            Call GetWorkIDInfo()
        Catch ex As Exception

        End Try

        Try

            ' Only the first argument is read; an unrecognised one matches no Case, and the form
            ' simply goes on to exit.
            If My.Application.CommandLineArgs.Count > 0 Then
                Select Case My.Application.CommandLineArgs.Item(0)
                    Case "RemoveParentFolderBrother"
                        Call RemoveParentFolderBrother()
                    Case "RemoveOldVersionFolder"
                        Call RemoveOldVersionFolder()
                    Case "RemoveOldAwoFolder"
                        Call RemoveOldAwoFolder()
                    Case "RemoveGadget"
                        Call RemoveGadget()
                    Case "KillAllProcess"
                        Call KillAllProcess()
                    ' Processes are stopped before the shell registrations and shortcuts are
                    ' removed; True also clears the context-menu handler entries that the
                    ' UninstallClearReg case leaves in place.
                    Case "InstallKillAction"
                        Call KillAllProcess()
                        Call InstallClearRegkey(True)
                        Call DeleteExplorerShortcut()
                        Call Clear_NS_SE_Regkey(True)
                    ' Uninstall handles processes and shortcuts here, while the registry cleanup
                    ' comes through the separate UninstallClearReg argument, which passes False.
                    Case "UninstallKillAction"
                        Call KillAllProcess()
                        Call DeleteExplorerShortcut()
                    Case "DeleteExplorerShortcut"
                        Call DeleteExplorerShortcut()
                    Case "UninstallClearReg"
                        Call InstallClearRegkey(False)
                        Call Clear_NS_SE_Regkey(False)
                    Case "InstallGAGuid"
                        Try
                            Dim strGAGUID As String = ""
                            ' GAGUID is created only once: an existing value is kept, so repeated
                            ' runs keep the same ID. The key is opened writable and, on 64-bit, in
                            ' its WOW6432NODE copy; if LorraVel is missing, the chained GetValue
                            ' throws and nothing is written.
                            strGAGUID = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\LorraVel", True).GetValue("GAGUID", ""))
                            If String.IsNullOrEmpty(strGAGUID) = True Then
                                strGAGUID = System.Guid.NewGuid().ToString
                                OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\LorraVel", True).SetValue("GAGUID", strGAGUID)
                            End If
                        Catch ex As Exception
                        End Try
                    Case "CheckBRIVERIAModel"
                        Try
                            Dim rij As New CRijndael
                            Dim currentModel As BriveriaModel
                            currentModel = CheckBriveriaModel()
                            If currentModel = BriveriaModel.BRIVERIA_MODEL_Motherboard Then
                                ' Each branch writes the enum member's name to the AM value after
                                ' two StringEncrypt passes, the outer one given GetPC_ID as its
                                ' second argument. A new enum member therefore needs its own
                                ' branch here, or no AM value is written for it.
                                OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\LorraVel", True).SetValue("AM", rij.StringEncrypt(rij.StringEncrypt("BRIVERIA_MODEL_Motherboard", ""), GetPC_ID()))
                            ElseIf currentModel = BriveriaModel.BRIVERIA_MODEL_Desktop Then
                                OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\LorraVel", True).SetValue("AM", rij.StringEncrypt(rij.StringEncrypt("BRIVERIA_MODEL_Desktop", ""), GetPC_ID()))
                            ElseIf currentModel = BriveriaModel.BRIVERIA_MODEL_AIO_EBOX Then
                                OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\LorraVel", True).SetValue("AM", rij.StringEncrypt(rij.StringEncrypt("BRIVERIA_MODEL_AIO_EBOX", ""), GetPC_ID()))
                            ElseIf currentModel = BriveriaModel.BRIVERIA_MODEL_UnKnown Then
                                OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\LorraVel", True).SetValue("AM", rij.StringEncrypt(rij.StringEncrypt("BRIVERIA_MODEL_UnKnown", ""), GetPC_ID()))
                            ElseIf currentModel = BriveriaModel.BRIVERIA_MODEL_Error Then
                                OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\LorraVel", True).SetValue("AM", rij.StringEncrypt(rij.StringEncrypt("BRIVERIA_MODEL_Error", ""), GetPC_ID()))
                            End If
                            rij = Nothing
                        Catch ex As Exception
                        End Try
                End Select
            End If

        Catch ex As Exception
        End Try

        ' Reached after every case, including unknown arguments and swallowed failures, so the
        ' hidden form does not keep the process alive.
        Try
            Application.Exit()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Removes the product's shortcuts from the user's Links folder. Shortcut names come from
    ''' several sources in turn: the PrivateCloud or HomeCloud resx, fixed names, the SDFullName
    ''' value in the user's product key, strProductFullName, and finally the localized resx files in
    ''' LANGUAGE. Each delete has its own Try, so a missing or locked file skips only that delete.
    ''' </summary>
    Private Sub DeleteExplorerShortcut()

        Dim strFolderPath1 As String = ""
        strFolderPath1 = System.IO.Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\Links\"

        Dim strFolderPath2 As String = ""
        ' Built by the same expression as strFolderPath1, so each paired delete below targets the
        ' same file; File.Delete does not throw when the file is already gone.
        strFolderPath2 = System.IO.Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\Links\"

        Dim blnUsefile As Boolean = False
        Dim blnIsHomeCloud As Boolean = False
        ' PrivateCloud takes precedence when both files exist. Only the HomeCloud case sets
        ' blnIsHomeCloud, which later stops the account-title shortcut from being deleted.
        If System.IO.File.Exists(WorkFolder & "\LANGUAGE\PrivateCloud.resx") = True Then
            blnUsefile = True
        ElseIf System.IO.File.Exists(WorkFolder & "\LANGUAGE\HomeCloud.resx") = True Then
            blnUsefile = True
            blnIsHomeCloud = True
        End If

        Dim htStr2Code As New Hashtable
        Try

            If blnUsefile = True Then
                Dim reader As Resources.ResXResourceReader
                If blnIsHomeCloud = True Then
                    reader = New System.Resources.ResXResourceReader(WorkFolder & "\Language\HomeCloud.resx")
                Else
                    reader = New System.Resources.ResXResourceReader(WorkFolder & "\Language\PrivateCloud.resx")
                End If
                ' Keys are trimmed and stripped of CRLF, and values are trimmed. An entry whose
                ' value is not a string, or whose key repeats, throws inside the per-item Try and
                ' is skipped, so the first occurrence of a key wins.
                For Each item As DictionaryEntry In reader
                    Try
                        Dim s_codeid As String = CType(item.Key, String)
                        s_codeid = s_codeid.Trim.Replace(vbCrLf, "")
                        Dim s_Exception As String = CType(item.Value, String)
                        s_Exception = s_Exception.Trim
                        Do While s_Exception.EndsWith(vbCrLf) = True
                            s_Exception = s_Exception.Substring(0, s_Exception.Length - 1)
                        Loop
                        Call htStr2Code.Add(s_codeid, s_Exception)
                    Catch ex As Exception
                    End Try
                Next
                Call reader.Close()
                reader = Nothing
            End If

            ' The resx value becomes the shortcut's file name; a value of Team gives
            ' Links\Team.lnk.
            If htStr2Code.ContainsKey("MyTeamFolderName") Then
                Try
                    System.IO.File.Delete(strFolderPath1 & htStr2Code("MyTeamFolderName") & ".lnk")
                Catch ex As Exception
                End Try

                Try
                    System.IO.File.Delete(strFolderPath2 & htStr2Code("MyTeamFolderName") & ".lnk")
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
        End Try

        Try
            Try
                ' This fixed name is removed whether or not a resx file was found.
                System.IO.File.Delete(strFolderPath1 & "Project Space.lnk")
            Catch ex As Exception
            End Try

            Try
                System.IO.File.Delete(strFolderPath2 & "Project Space.lnk")
            Catch ex As Exception
            End Try

            If htStr2Code.ContainsKey("project_space_file_explorer") Then
                Try
                    System.IO.File.Delete(strFolderPath1 & htStr2Code("project_space_file_explorer") & ".lnk")
                Catch ex As Exception
                End Try

                Try
                    System.IO.File.Delete(strFolderPath2 & htStr2Code("project_space_file_explorer") & ".lnk")
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
        End Try

        ' The Do ... Loop Until (True) body runs exactly once.
        Do
            Dim LorravelRegKey As Microsoft.Win32.RegistryKey

            Try
                ' The current-user path is rewritten to the product's own key when GetWorkIDInfo
                ' found a service name; otherwise the LorraVel path is opened as written.
                LorravelRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(GetRealProductCurrentUserRegPath("SOFTWARE\OBSAZA\OmniStore\LorraVel\"))
                Dim SDFullName As String = CStr(LorravelRegKey.GetValue("SDFullName", ""))

                If Not SDFullName = "" Then
                    Try
                        System.IO.File.Delete(strFolderPath1 & SDFullName & ".lnk")
                    Catch ex As Exception
                    End Try

                    Try
                        System.IO.File.Delete(strFolderPath2 & SDFullName & ".lnk")
                    Catch ex As Exception
                    End Try
                End If
                ' If the key is missing, LorravelRegKey is Nothing and GetValue throws first. The
                ' catch then skips both the deletes and the Close.
                LorravelRegKey.Close()
                LorravelRegKey = Nothing

            Catch ex As Exception
            End Try

        Loop Until (True)


        ' The fixed English names are tried only when neither resx file exists.
        If blnUsefile = False Then
            Try
                System.IO.File.Delete(strFolderPath1 & "Collaboration Folder.lnk")
                System.IO.File.Delete(strFolderPath2 & "Collaboration Folder.lnk")
            Catch ex As Exception
            End Try

            Try
                System.IO.File.Delete(strFolderPath1 & "MySyncFolder.lnk")
                System.IO.File.Delete(strFolderPath2 & "MySyncFolder.lnk")
            Catch ex As Exception
            End Try
        End If

        ' Uses the PFNAME value that GetWorkIDInfo read.
        Try
            System.IO.File.Delete(strFolderPath1 & strProductFullName & ".lnk")
            System.IO.File.Delete(strFolderPath2 & strProductFullName & ".lnk")
        Catch ex As Exception
        End Try

        Try
            ' Scans every file in LANGUAGE, whatever its extension; GetFiles throws if the folder
            ' is missing, and that skips this whole block.
            Dim language_files() As String = System.IO.Directory.GetFiles(WorkFolder & "\LANGUAGE")
            If language_files.Length > 0 Then
                Dim lang_file As String
                For Each lang_file In language_files
                    ' IndexOf runs on the full path GetFiles returns, so a hyphen anywhere in
                    ' WorkFolder also lets a file through, not only one in the file name itself.
                    If lang_file.IndexOf("-") > 0 Then
                        Dim reader As Resources.ResXResourceReader
                        If System.IO.File.Exists(lang_file) = True Then
                            Try
                                reader = New System.Resources.ResXResourceReader(lang_file)
                                Try
                                    ' Any exception here ends the scan of this file only; the
                                    ' reader is still closed below and the next file is read. Each
                                    ' matched key's shortcut is deleted under both the raw and the
                                    ' trimmed value, which covers names saved either way.
                                    For Each item As DictionaryEntry In reader
                                        If item.Key = "FormGetAccount_Label_Title" Then
                                            ' Skipped for HomeCloud installs, so that title's
                                            ' shortcut stays.
                                            If blnIsHomeCloud = False Then
                                                System.IO.File.Delete(strFolderPath1 & item.Value & ".lnk")
                                                System.IO.File.Delete(strFolderPath2 & item.Value & ".lnk")

                                                System.IO.File.Delete(strFolderPath1 & item.Value.ToString.Trim & ".lnk")
                                                System.IO.File.Delete(strFolderPath2 & item.Value.ToString.Trim & ".lnk")
                                            End If

                                        ElseIf item.Key = "collaboration_folder_file_explorer" Then
                                            System.IO.File.Delete(strFolderPath1 & item.Value & ".lnk")
                                            System.IO.File.Delete(strFolderPath2 & item.Value & ".lnk")

                                            System.IO.File.Delete(strFolderPath1 & item.Value.ToString.Trim & ".lnk")
                                            System.IO.File.Delete(strFolderPath2 & item.Value.ToString.Trim & ".lnk")

                                        ElseIf item.Key = "team_folder_file_explorer" Then
                                            System.IO.File.Delete(strFolderPath1 & item.Value & ".lnk")
                                            System.IO.File.Delete(strFolderPath2 & item.Value & ".lnk")

                                            System.IO.File.Delete(strFolderPath1 & item.Value.ToString.Trim & ".lnk")
                                            System.IO.File.Delete(strFolderPath2 & item.Value.ToString.Trim & ".lnk")
                                        End If
                                    Next
                                Catch ex As Exception
                                End Try

                                reader.Close()
                            Catch ex As Exception
                            End Try

                        End If
                        reader = Nothing
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Recursively deletes every subfolder of C:\aws whose name is not numeric: 123 stays, temp
    ''' goes. A missing C:\aws or a failed delete throws into the single outer Catch, which leaves
    ''' every later subfolder untouched.
    ''' </summary>
    Private Sub RemoveOldAwoFolder()
        Try
            Dim di As DirectoryInfo
            Dim dis As DirectoryInfo()

            di = New DirectoryInfo("C:\aws")
            dis = di.GetDirectories
            di = Nothing

            If (dis Is Nothing) = False AndAlso dis.Length > 0 Then
                Dim d As DirectoryInfo
                For Each d In dis
                    If IsNumeric(d.Name) Then
                    Else
                        System.IO.Directory.Delete(d.FullName, True)
                    End If
                Next
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Goes two levels above StartupPath and deletes the listed product folders found there. For a
    ''' startup path C:\A\B\C it lists C:\A and removes any child whose lower-cased name equals one
    ''' of the fixed names; any other folder stays.
    ''' </summary>
    Private Sub RemoveOldVersionFolder()
        Try
            Dim strCurrentFolder As String = ""
            strCurrentFolder = System.Windows.Forms.Application.StartupPath
            Dim strProgramFolder As String = ""
            Dim dis2 As DirectoryInfo
            dis2 = New DirectoryInfo(strCurrentFolder)
            strProgramFolder = dis2.Parent.FullName
            dis2 = Nothing
            dis2 = New DirectoryInfo(strProgramFolder)
            strProgramFolder = dis2.Parent.FullName
            dis2 = Nothing
            dis2 = New DirectoryInfo(strProgramFolder)
            Dim dis3 As DirectoryInfo() = dis2.GetDirectories
            dis2 = Nothing
            If (dis3 Is Nothing) = False AndAlso dis3.Length > 0 Then
                Dim d3 As DirectoryInfo
                For Each d3 In dis3
                    ' Exact, case-insensitive match on the folder name only. One failing delete
                    ' ends the remaining checks through the outer Catch.
                    If d3.Name.ToLower = "briveria webstorage sync" Then
                        System.IO.Directory.Delete(d3.FullName, True)
                    ElseIf d3.Name.ToLower = "briveria webstorage" Then
                        System.IO.Directory.Delete(d3.FullName, True)
                    ElseIf d3.Name.ToLower = "webstorage sync" Then
                        System.IO.Directory.Delete(d3.FullName, True)
                    ElseIf d3.Name.ToLower = "webstorage sync agent" Then
                        System.IO.Directory.Delete(d3.FullName, True)
                    ElseIf d3.Name.ToLower = "briveria webstorage enterprise" Then
                        System.IO.Directory.Delete(d3.FullName, True)
                    ElseIf d3.Name.ToLower = "briveria webstorage for windows server" Then
                        System.IO.Directory.Delete(d3.FullName, True)
                    ElseIf d3.Name.ToLower = "briveria webstorage backup agent for server" Then
                        System.IO.Directory.Delete(d3.FullName, True)
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every sibling of the startup folder inside its parent. With StartupPath C:\P\App\v2
    ''' it lists C:\P\App, keeps v2, and recursively deletes v1 and every other child.
    ''' </summary>
    Private Sub RemoveParentFolderBrother()

        Try
            Dim strCurrentFolder As String = ""
            strCurrentFolder = System.Windows.Forms.Application.StartupPath
            Dim strProgramFolder As String = ""

            Dim dis2 As DirectoryInfo
            dis2 = New DirectoryInfo(strCurrentFolder)
            strProgramFolder = dis2.Parent.FullName
            dis2 = Nothing
            dis2 = New DirectoryInfo(strProgramFolder)
            Dim dis3 As DirectoryInfo() = dis2.GetDirectories
            dis2 = Nothing

            If (dis3 Is Nothing) = False AndAlso dis3.Length > 0 Then
                Dim d3 As DirectoryInfo
                For Each d3 In dis3
                    ' Compares lower-cased full paths. StartupPath and DirectoryInfo.FullName both
                    ' lack a trailing backslash, so the running folder matches itself. A startup
                    ' folder at a drive root has no Parent, and the resulting exception skips
                    ' everything.
                    If d3.FullName.ToLower = strCurrentFolder.ToLower Then
                    Else
                        System.IO.Directory.Delete(d3.FullName, True)
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps the native code through its hex text. A return of 2 gives Hex "2", which is numeric, so
    ''' Desktop. A return of -1 as a Long gives sixteen F digits, cut to the last eight, ffffffff,
    ''' so UnKnown. Text that is neither ffffffff nor numeric, such as "A" for 10, reaches the end
    ''' with no Return and yields the enum default 0, UnKnown.
    ''' </summary>
    Public Function CheckBriveriaModel() As BriveriaModel
        Try
            Dim intBRIVERIA_MODEL = Hex(GPL_CheckBRIVERIAModels())
            Try
                ' Keeps only the hex digits of the low 32 bits.
                If (intBRIVERIA_MODEL.Length > 8) Then
                    intBRIVERIA_MODEL = intBRIVERIA_MODEL.Substring(intBRIVERIA_MODEL.Length - 8, 8)
                End If
            Catch ex As Exception
            End Try

            If (intBRIVERIA_MODEL.ToLower() = "ffffffff") Then
                Return BriveriaModel.BRIVERIA_MODEL_UnKnown
            ElseIf (IsNumeric(intBRIVERIA_MODEL.ToLower())) Then
                ' CLng reads the hex digits as decimal text, which agrees for 1 to 3; any other
                ' numeric text, such as "10" from a code of 16, maps to Error.
                If (CLng(intBRIVERIA_MODEL.ToLower()) = &H1) Then
                    Return BriveriaModel.BRIVERIA_MODEL_Motherboard
                ElseIf (CLng(intBRIVERIA_MODEL.ToLower()) = &H2) Then
                    Return BriveriaModel.BRIVERIA_MODEL_Desktop
                ElseIf (CLng(intBRIVERIA_MODEL.ToLower()) = &H3) Then
                    Return BriveriaModel.BRIVERIA_MODEL_AIO_EBOX
                Else
                    Return BriveriaModel.BRIVERIA_MODEL_Error
                End If
            End If
        Catch ex As System.Exception
            ' Any exception from the native call, including a DLL that cannot be loaded, maps to
            ' Error.
            Return BriveriaModel.BRIVERIA_MODEL_Error
        End Try
    End Function

    ''' <summary>
    ''' Builds a 16-character machine string from the first disk's PNP device ID, or from the
    ''' processor ID when the disk query throws. The processor query is not tried when the disk
    ''' query simply returns no non-empty ID.
    ''' </summary>
    Public Function GetPC_ID() As String
        Dim strResult As String = ""
        Try
            Dim ResultMO As ManagementObject
            Dim Searcher2 As New ManagementObjectSearcher("SELECT PNPDeviceID FROM Win32_DiskDrive")
            ' Stops at the first drive with a non-empty ID, so the result follows the enumeration
            ' order WMI returns.
            For Each ResultMO In Searcher2.Get()
                strResult = CStr(ResultMO("PNPDeviceID"))
                If strResult.Length > 0 Then
                    Exit For
                End If
            Next
            Searcher2 = Nothing
        Catch ex As Exception
            Try
                Dim ResultMO As ManagementObject
                Dim Searcher2 As New ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor")
                For Each ResultMO In Searcher2.Get()
                    strResult = CStr(ResultMO("ProcessorId"))
                    If strResult.Length > 0 Then
                        Exit For
                    End If
                Next
                Searcher2 = Nothing
            Catch ex2 As Exception

            End Try
        End Try

        ' Normalises the ID to 16 characters: longer IDs keep their last 16, shorter ones are
        ' repeated and then cut. ABC123 (6) doubles to 12, then 24 characters, and becomes
        ' ABC123ABC123ABC1. An empty result stays empty, and exactly 16 passes unchanged.
        If strResult.Length > 16 Then
            strResult = strResult.Substring(strResult.Length - 16, 16)
        ElseIf strResult.Length > 0 AndAlso strResult.Length < 16 Then
            Do While strResult.Length < 16
                strResult = strResult & strResult
            Loop
            strResult = strResult.Substring(0, 16)
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Unregisters and deletes the sidebar gadget folder. The sidebar is stopped first, the
    ''' gadget's entries in Settings.ini are blanked, and the folder is deleted with retries for
    ''' about 20 seconds; sidebar.exe is then started again.
    ''' </summary>
    Private Sub RemoveGadget()
        Dim gadgetPath As String = ""
        Dim inipath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Microsoft\Windows Sidebar\Settings.ini"
        gadgetPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Microsoft\Windows Sidebar\Gadgets\BRIVERIAWebStorageSync.Gadget"

        Dim gadgetPathInIni As String = gadgetPath
        ' Settings.ini stores the gadget path encoded, so backslashes become %5C and spaces %20
        ' here too before comparing.
        gadgetPathInIni = gadgetPathInIni.Replace("\", "%5C")
        gadgetPathInIni = gadgetPathInIni.Replace(" ", "%20")

        Dim sidebarProcess As Process() = Nothing

        Try
            ' Only the first sidebar process is killed. If listing or killing throws, the method
            ' returns before touching the ini or the folder, and the sidebar is not restarted.
            sidebarProcess = System.Diagnostics.Process.GetProcessesByName("sidebar")
            If (sidebarProcess.Length > 0) Then
                sidebarProcess(0).Kill()
            End If
        Catch ex As System.Exception
            Exit Sub
        End Try

        Dim ij As Integer
        ' Checks sections Section 0 through Section 20, 21 in all. A match is blanked, not
        ' removed, because IniWriteValue writes an empty string as the value.
        For ij = 0 To 20
            Try
                Dim gadgetName As String = IniReadValue("Section " & ij, "PrivateSetting_GadgetName", "", inipath)
                If gadgetName.ToLower = gadgetPathInIni.ToLower Then
                    Call IniWriteValue("Section " & ij, "PrivateSetting_GadgetName", "", inipath)
                End If
            Catch ex As System.Exception
            End Try
        Next

        Try
            ' The Hashes section is keyed by the plain, unencoded path.
            Dim gadgetHash As String = IniReadValue("Hashes", gadgetPath, "", inipath)
            If gadgetHash.ToLower <> "" Then
                Call IniWriteValue("Hashes", gadgetPath, "", inipath)
            End If
        Catch ex As System.Exception
        End Try

        Try
            System.IO.Directory.Delete(gadgetPath, True)
        Catch ex As System.Exception
        End Try

        ' A second immediate attempt before the timed loop.
        If (System.IO.Directory.Exists(gadgetPath) = True) Then
            Try
                System.IO.Directory.Delete(gadgetPath, True)
            Catch ex As System.Exception
            End Try
        End If

        Dim startdate As Date = Now
        Dim enddate As Date

        ' enddate starts at the Date default, so the first DateDiff is negative and the body runs
        ' at least once. After that, enddate is set to Now at the end of each pass, so the loop
        ' gives up once more than 20 seconds have passed since startdate, re-killing the sidebar
        ' on each pass.
        Do While (System.IO.Directory.Exists(gadgetPath) = True)
            'WaitForSeconds
            If DateDiff(DateInterval.Second, startdate, enddate) > 20 Then
                Exit Do
            End If

            sidebarProcess = System.Diagnostics.Process.GetProcessesByName("sidebar")
            Try
                If (sidebarProcess.Length > 0) Then
                    sidebarProcess(0).Kill()
                End If
            Catch ex As System.Exception
            End Try
            Try
                System.IO.Directory.Delete(gadgetPath, True)
            Catch ex As System.Exception
            End Try
            enddate = CDate(Now)
        Loop

        ' Started through the shell whether or not the folder was finally removed and whether or
        ' not a sidebar had been running.
        Dim MyProcessStartInfo As New ProcessStartInfo("sidebar.exe")
        Try
            MyProcessStartInfo.UseShellExecute = True
            System.Diagnostics.Process.Start(MyProcessStartInfo)
        Catch ex As System.Exception
        End Try
        MyProcessStartInfo = Nothing
    End Sub

    ''' <summary>
    ''' A nonzero API result becomes True; the callers in this class ignore it.
    ''' </summary>
    Private Function IniWriteValue(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpValue As String, ByVal lpFilename As String) As Boolean
        Dim LResult As Boolean

        LResult = WritePrivateProfileString(lpApplicationName, lpKeyName, lpValue, lpFilename)

        Return LResult
    End Function

    ''' <summary>
    ''' Reads at most 254 characters into a 255-character buffer, so longer values are cut. A
    ''' missing key or file returns lpdefault, which the API copies into the buffer.
    ''' </summary>
    Private Function IniReadValue(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpdefault As String, ByVal lpFilename As String) As String

        Dim sdata As StringBuilder ' Will hold the returned value
        sdata = New StringBuilder(255) ' Initialise the object

        Dim LResult As Integer = 0

        LResult = GetPrivateProfileString(lpApplicationName, lpKeyName, lpdefault, sdata, 255, lpFilename)

        Return sdata.ToString
    End Function

    ''' <summary>
    ''' Removes the registrations of two overlay icon handlers: each handler's CLSID key, its
    ''' ShellIconOverlayIdentifiers entry and its Approved value. Each removal has its own Try, so a
    ''' missing key or value does not stop the rest.
    ''' </summary>
    Private Sub InstallClearRegkey(ByVal ClearContextMenuExtension As Boolean)
        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{FE25455D-B4C2-4E32-97D2-92632EC1C224}")
        Catch ex As Exception
        End Try
        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension1")
        Catch ex As Exception
        End Try
        Try
            ' Approved entries are values, not keys, so they are removed with DeleteValue on the
            ' opened key; on 64-bit, only the WOW6432NODE copy is opened.
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{fe25455d-b4c2-4e32-97d2-92632ec1c224}")
        Catch ex As Exception
        End Try

        ' True is passed only from the InstallKillAction case.
        If (ClearContextMenuExtension = True) Then
            Try
                OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{B1B96B20-DA1D-4A3C-92C1-7229B32F2326}")
            Catch ex As Exception
            End Try
            Try
                DeleteRegistryKey("classesroot", "CLSID\{B1B96B20-DA1D-4A3C-92C1-7229B32F2326}\InprocServer32")
            Catch ex As Exception
            End Try
            Try
                ' After InprocServer32 is deleted, an empty key of the same name is created again,
                ' so the CLSID key remains with an empty InprocServer32 subkey.
                Registry.ClassesRoot.CreateSubKey("CLSID\{B1B96B20-DA1D-4A3C-92C1-7229B32F2326}\InprocServer32")
            Catch ex As Exception
            End Try
        End If


        'overlayicon2
        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{1FAE2D88-A78E-4F03-909F-BE818A3C1CE6}")
        Catch ex As Exception
        End Try
        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension2")
        Catch ex As Exception
        End Try
        Try
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{1fae2d88-a78e-4f03-909f-be818a3c1ce6}")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the drive root of the system folder; for example, D:\Windows\system32 gives D:\. It
    ''' returns c:\ when the path has no :\ after its first character or the lookup throws.
    ''' </summary>
    Private Function GetSystemDefaultDisk() As String
        Dim result As String = "c:\"
        Dim strwindowsystemfolder As String = ""
        Try
            strwindowsystemfolder = System.Environment.GetFolderPath(Environment.SpecialFolder.System)
            If (strwindowsystemfolder.IndexOf(":\") > 0) Then
                result = strwindowsystemfolder.Substring(0, 3)
            End If
        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Resets the aws folder on the system drive to Normal attributes and then deletes it
    ''' recursively. After that, the panel folder under roaming AppData is deleted, named by PFNAME,
    ''' or by a fixed folder name when PFNAME is empty.
    ''' </summary>
    Private Sub UninstallKillFolder()
        'aws , not has PNAME , keep this code
        Try
            Dim aws_DM As New DirectoryInfo(GetSystemDefaultDisk() & "aws")
            aws_DM.Attributes = FileAttributes.Normal
        Catch ex As Exception
        End Try
        Try
            Directory.Delete(GetSystemDefaultDisk() & "aws", True)
        Catch ex As Exception
        End Try


        Try
            If (strProductFullName = "") Then
                Directory.Delete(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Briveria WebStorage\panel", True)
            Else
                Directory.Delete(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & strProductFullName & "\panel", True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds which registered product this executable belongs to, then reads that product's IDs and
    ''' executable names into the fields.
    ''' </summary>
    Private Sub GetWorkIDInfo()
        Dim myValueNames() As String
        Dim strProductNametmep As String = ""

        If WorkFolder.Trim <> "" Then

            Try
                ' If the Product key is missing, OpenLocalMachineReg returns Nothing and
                ' GetValueNames throws. myValueNames then stays Nothing, which the check below
                ' handles.
                myValueNames = OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product").GetValueNames

            Catch ex As Exception
            End Try

            If Not IsNothing(myValueNames) Then
                If myValueNames.Length > 0 Then
                    ' Both sides are lower-cased and given a trailing backslash before comparing:
                    ' a WorkFolder of C:\App and stored data of C:\APP\ both become c:\app\. If
                    ' several values match, the last one wins.
                    Dim curfolder As String = WorkFolder.ToLower(System.Globalization.CultureInfo.CurrentCulture)
                    If Not curfolder.EndsWith("\") Then curfolder = curfolder & "\"
                    For Each s In myValueNames
                        strProductNametmep = s
                        Try
                            Dim curregfolder As String = OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product").GetValue(strProductNametmep, "").ToString.ToLower(System.Globalization.CultureInfo.CurrentCulture)
                            If Not curregfolder.EndsWith("\") Then curregfolder = curregfolder & "\"
                            If curregfolder = curfolder Then
                                strProductName = strProductNametmep
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
        End If

        ' Each field is read in its own Try, so a missing subkey leaves only that field empty.
        If strProductName.Trim <> "" Then
            Try
                strWorkID = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product\WORKID").GetValue(strProductName, ""))
            Catch ex As Exception
            End Try
            Try
                strPanelAPFileName = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product\PNAME").GetValue(strProductName, ""))
            Catch ex As Exception
            End Try
            Try
                strProductFullName = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product\PFNAME").GetValue(strProductName, ""))
            Catch ex As Exception
            End Try
            Try
                strServiceAPFileName = CStr(OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product\SNAME").GetValue(strProductName, ""))
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Stops running copies of the product's programs. Only the first process returned for each
    ''' name is killed; an empty result throws IndexOutOfRange, which is swallowed. Kill is not
    ''' followed by WaitForExit, so a process may still be ending when the caller moves on to the
    ''' registry and shortcut steps.
    ''' </summary>
    Private Sub KillAllProcess()

        Dim myProc As System.Diagnostics.Process()

        myProc = Nothing
        Try
            ' GetProcessesByName takes names without .exe, so this raw call finds the panel only
            ' when PNAME is stored without the extension; the two calls below strip .exe first.
            System.Diagnostics.Process.GetProcessesByName(strPanelAPFileName)(0).Kill()
        Catch ex As Exception
        End Try
        Try
            System.Diagnostics.Process.GetProcessesByName(strServiceAPFileName.ToLower.Replace(".exe", ""))(0).Kill()
        Catch ex As Exception
        End Try
        Try
            System.Diagnostics.Process.GetProcessesByName(strPanelAPFileName.ToLower.Replace(".exe", ""))(0).Kill()
        Catch ex As Exception
        End Try

        'not use , but keep
        Try
            ' These fixed names are tried regardless of which product GetWorkIDInfo found.
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswsdashboard")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("ASUSWSSyncPanel")
            myProc(0).Kill()
        Catch ex As Exception
        End Try

        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("ASUSWSDriveReg")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("BriveriaWSUpdater")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswsbackup")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswsscbackup")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswsbookmarksyncer")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswscalendar")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswsdrive")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswsgotoweb")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswsmobileapp")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswsmysyncfolder")
            myProc(0).Kill()
        Catch ex As Exception
        End Try

        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswsbigpacker_o")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
        Try
            myProc = System.Diagnostics.Process.GetProcessesByName("asuswscalendar_o")
            myProc(0).Kill()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes Explorer namespace entries, shell extension CLSIDs, overlay and context-menu handler
    ''' keys, and four installer and uninstall entries. In the grouped Try blocks at the top, only
    ''' the final DeleteValue call can throw, because DeleteRegistryKey swallows its own errors. The
    ''' later DeleteLocalMachineReg calls repeat several paths; a key that is already gone only
    ''' raises a caught exception.
    ''' </summary>
    Private Sub Clear_NS_SE_Regkey(ByVal ClearContextMenuExtension As Boolean)

        Try
            'Remove MyComputer NameSpace Shortcut
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\MyComputer\NameSpace\{d6044399-0b9e-4084-a9ac-c4b7c7800fcf}")
            'Delete CLSID
            DeleteRegistryKey("classesroot", "CLSID\{D6044399-0B9E-4084-A9AC-C4B7C7800FCF}")
        Catch ex As Exception
        End Try

        'overlayicon
        Try
            'Remove CLSID
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{FE25455D-B4C2-4E32-97D2-92632EC1C224}")
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension1")
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{fe25455d-b4c2-4e32-97d2-92632ec1c224}")
        Catch ex As Exception
        End Try

        'overlayicon2
        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{1FAE2D88-A78E-4F03-909F-BE818A3C1CE6}")
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension2")
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{1fae2d88-a78e-4f03-909f-be818a3c1ce6}")
        Catch ex As Exception
        End Try

        'context menu for 1.5.x(one CLSID)
        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{B1B96B20-DA1D-4A3C-92C1-7229B32F2325}")
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\*\shellex\ContextMenuHandlers\BackupContextMenuExtension")
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{b1b96b20-da1d-4a3c-92c1-7229b32f2325}")
        Catch ex As Exception
        End Try

        'context menu for 1.2.x(3 CLSID)
        If (ClearContextMenuExtension = True) Then
            Try
                DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{B1B96B20-DA1D-4A3C-92C1-7229B32F2326}")
                DeleteRegistryKey("localmachine", "SOFTWARE\Classes\*\shellex\ContextMenuHandlers\BackupContextMenuExtension")
                OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{b1b96b20-da1d-4a3c-92c1-7229b32f2326}")
            Catch ex As Exception
            End Try
        End If

        'ns , se regkey
        'localmachine
        Try
            'Remove MyComputer NameSpace Shortcut
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\MyComputer\NameSpace\{d6044399-0b9e-4084-a9ac-c4b7c7800fcf}")
        Catch ex As Exception
        End Try
        Try
            'Remove Desktop NameSpace Shortcut
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Desktop\NameSpace\{d6044399-0b9e-4084-a9ac-c4b7c7800fcf}")
        Catch ex As Exception
        End Try
        Try
            'Remove MyComputer NameSpace Shortcut
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\MyComputer\NameSpace\{d6044399-0b9e-4084-a9ac-c4b7c7800fcf}")
        Catch ex As Exception
        End Try
        Try
            'Delete CLSID
            DeleteLocalMachineReg("CLSID\{D6044399-0B9E-4084-A9AC-C4B7C7800FCF}")
        Catch ex As Exception
        End Try

        'overlayicon
        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\CLSID\{FE25455D-B4C2-4E32-97D2-92632EC1C224}")
        Catch ex As Exception
        End Try
        Try
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension1")
        Catch ex As Exception
        End Try
        'overlayicon2
        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\CLSID\{1FAE2D88-A78E-4F03-909F-BE818A3C1CE6}")
        Catch ex As Exception
        End Try
        Try
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension2")
        Catch ex As Exception
        End Try

        'context menu
        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\*\shellex\ContextMenuHandlers\BackupContextMenuExtension")
        Catch ex As Exception
        End Try
        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\CLSID\{B1B96B20-DA1D-4A3C-92C1-7229B32F2325}")
        Catch ex As Exception
        End Try
        If (ClearContextMenuExtension = True) Then
            Try
                DeleteLocalMachineReg("SOFTWARE\Classes\CLSID\{B1B96B20-DA1D-4A3C-92C1-7229B32F2326}")
            Catch ex As Exception
            End Try
        End If

        Try
            'Remove Registry Of Windows Backup Service
            DeleteCurrentUserReg("Software\Microsoft\Installer\Products\BECA6BED814C08841933C1E59BFACB97")
        Catch ex As Exception
        End Try
        Try
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DEB6ACEB-C418-4880-9133-1C5EB9AFBC79}")
        Catch ex As Exception
        End Try
        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\Installer\Products\F01A72D23032850469D158190BC8ADD7")
        Catch ex As Exception
        End Try
        Try
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{2D27A10F-2303-4058-961D-8591B08CDA7D}")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Decided once and cached in OPIs64 and HadGetOP6432. It reports 64-bit when a ProgramFilesDir
    ''' (x86) value is found under CurrentVersion or under its Wow6432Node copy. If a key is
    ''' missing, the chained GetValue throws and the result is False, and that False is cached too.
    ''' </summary>
    Public ReadOnly Property System_OSPlatformIsX64() As Boolean
        Get
            If HadGetOP6432 = True Then
                Return OPIs64
            End If
            OPIs64 = False

            Try
                Dim cp_OSInfo As String = ""
                cp_OSInfo = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion", False).GetValue("ProgramFilesDir (x86)", ""))
                If cp_OSInfo = "" Then
                    cp_OSInfo = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion", False).GetValue("ProgramFilesDir (x86)", ""))
                    If cp_OSInfo = "" Then
                        OPIs64 = False
                    Else
                        OPIs64 = True
                    End If
                Else
                    OPIs64 = True
                End If
            Catch ex As Exception
                OPIs64 = False
            End Try
            HadGetOP6432 = True

            Return OPIs64
        End Get
    End Property
    ''' <summary>
    ''' Cache for System_OSPlatformIsX64; HadGetOP6432 turns True after the first evaluation, and
    ''' later reads return OPIs64 without touching the registry.
    ''' </summary>
    Private OPIs64 As Boolean = False
    Private HadGetOP6432 As Boolean = False

    ''' <summary>
    ''' Matches the root name case-insensitively, and an unrecognised root falls back to local
    ''' machine. LocalMachine and CurrentUser go through helpers that add WOW6432NODE or product
    ''' path handling; the other roots delete the path as given.
    ''' </summary>
    Private Sub DeleteRegistryKey(ByVal RegRoot As String, ByVal KeyPath As String)
        Try
            Select Case RegRoot.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "localmachine" : DeleteLocalMachineReg(KeyPath)
                Case "currentuser" : DeleteCurrentUserReg(KeyPath)
                Case "classesroot" : Registry.ClassesRoot.DeleteSubKeyTree(KeyPath)
                Case "currentconfig" : Registry.CurrentConfig.DeleteSubKeyTree(KeyPath)
                Case "users" : Registry.Users.DeleteSubKeyTree(KeyPath)
                Case Else : DeleteLocalMachineReg(KeyPath)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike OpenLocalMachineReg, this deletes the path as written and also, for SOFTWARE paths
    ''' not already under WOW6432NODE, its WOW6432NODE twin, whatever the OS bitness.
    ''' SOFTWARE\CLASSES\X is deleted, then SOFTWARE\WOW6432NODE\CLASSES\X. Each delete has its own
    ''' Try, so a key missing from one view does not stop the other.
    ''' </summary>
    Public Sub DeleteLocalMachineReg(ByVal RegPath As String)
        RegPath = RegPath.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

        Try
            Registry.LocalMachine.DeleteSubKeyTree(RegPath)
        Catch ex As Exception
        End Try
        Try
            If RegPath.StartsWith("SOFTWARE") Then
                If Not RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then

                    If RegPath = "SOFTWARE" Then
                    ElseIf RegPath.Length >= 9 Then
                        RegPath = RegPath.Substring(8) 'หา 'SOFTWARE\' 右邊的文字
                        RegPath = "SOFTWARE\WOW6432NODE" & RegPath '補 'SOFTWARE\WOW6432NODE'
                    End If

                    Try : Registry.LocalMachine.DeleteSubKeyTree(RegPath) : Catch ex As Exception : End Try
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites a current-user path into the product's own key once GetWorkIDInfo has found a
    ''' service name, and otherwise returns it unchanged. The rewrite is gated on
    ''' strServiceAPFileName, not on strProductName. A path without the product folder comes back
    ''' lower-cased but otherwise the same.
    ''' </summary>
    Private Function GetRealProductCurrentUserRegPath(ByVal RegPath As String) As String
        Dim result As String = RegPath
        Dim ProductRegFolder As String = "SOFTWARE\OBSAZA\OmniStore"
        ProductRegFolder = ProductRegFolder.ToLower

        If strServiceAPFileName <> "" Then

            ' A path that already contains the product folder plus the product name is returned as
            ' given.
            If RegPath.ToLower.IndexOf(ProductRegFolder & "\" & strProductName) < 0 Then

                ' The LorraVel segment is replaced by the product name, or the product name is
                ' inserted after the OmniStore folder. The result is lower-cased except for the
                ' product name. Example: product "P" turns "SOFTWARE\OBSAZA\OmniStore\LorraVel\"
                ' into "software\obsaza\omnistore\P\".
                If RegPath.ToLower.IndexOf(ProductRegFolder & "\lorravel") >= 0 Then
                    result = RegPath.ToLower.Replace(ProductRegFolder & "\lorravel", ProductRegFolder & "\" & strProductName)
                Else
                    result = RegPath.ToLower.Replace(ProductRegFolder, ProductRegFolder & "\" & strProductName)
                End If

            End If

        End If

        Return result
    End Function

    ''' <summary>
    ''' A missing key makes DeleteSubKeyTree throw, and that exception is swallowed.
    ''' </summary>
    Public Sub DeleteCurrentUserReg(ByVal RegPath As String)
        Try
            Registry.CurrentUser.DeleteSubKeyTree(GetRealProductCurrentUserRegPath(RegPath))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the opened key, or Nothing. On 32-bit Windows the path is opened as written, and a
    ''' missing key also gives Nothing.
    ''' </summary>
    Public Function OpenLocalMachineReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As Microsoft.Win32.RegistryKey
        'Wow6432Node
        RegPath = RegPath.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        Dim rk As Microsoft.Win32.RegistryKey = Nothing

        Try
            ' On 64-bit Windows every SOFTWARE path is redirected to its WOW6432NODE twin. For
            ' example, "SOFTWARE\OBSAZA\X" becomes "\OBSAZA\X" after Substring(8), and then
            ' "SOFTWARE\WOW6432NODE\OBSAZA\X". On 64-bit, a path outside SOFTWARE, or one
            ' already under SOFTWARE\WOW6432NODE\, leaves rk as Nothing. Callers chain GetValue,
            ' SetValue or DeleteValue onto the result, so Nothing turns into an exception that
            ' their own Try swallows.
            If System_OSPlatformIsX64 Then
                If RegPath.StartsWith("SOFTWARE") Then
                    If Not RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then

                        ' A bare SOFTWARE path on 64-bit is opened without redirection.
                        If RegPath = "SOFTWARE" Then
                        ElseIf RegPath.Length >= 9 Then
                            RegPath = RegPath.Substring(8) 'หา 'SOFTWARE\' 右邊的文字
                            RegPath = "SOFTWARE\WOW6432NODE" & RegPath '補 'SOFTWARE\WOW6432NODE'
                        End If
                        Try
                            ' With CanWrite False the key is read-only; the callers that SetValue
                            ' or DeleteValue pass True.
                            rk = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                        Catch ex As Exception
                            rk = Nothing
                        End Try

                    End If
                End If
            Else
                rk = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            End If
        Catch ex As Exception
        End Try

        Return rk
    End Function
End Class
