' Builds and holds a module-wide array of obsaZaDLL.PublicFunction objects, one per value found
' under a product registry key, and routes INI lookups through a chosen entry. OpenLocalMachineReg
' reads HKEY_LOCAL_MACHINE paths and, on 64-bit Windows, redirects SOFTWARE paths to the
' WOW6432Node branch. NewPublicFunction must run before GetPrivateProfileString, because it fills
' PF through GetWork_PF and OpenLocalMachineReg.
Imports Microsoft.Win32

Module PublicModule

#Region "New Job Const"
    ''' <summary>
    ''' Filled by GetWork_PF in the order returned by GetValueNames, so an index here is the PF_i
    ''' that callers pass to GetPrivateProfileString.
    ''' </summary>
    Friend PF() As obsaZaDLL.PublicFunction

    ''' <summary>
    ''' Win32 call that returns the system default language identifier as a 16-bit value.
    ''' </summary>
    Public Declare Function GetSystemDefaultLangID Lib "kernel32" () As Short
#End Region

#Region "Public Function"
    Dim logit As Boolean

    Dim RegInLocalMachine As Boolean = False
    Friend DirToIDMaptable As New SortedList
    Friend FolderItemList As New Hashtable
    Friend RootFolderItemList As New SortedList
    Friend OPIs64 As Boolean = False

    ''' <summary>
    ''' PF_i must lie in 0 to PF.Length-1. The key name is first passed through that entry's
    ''' Backup_FixRealPathToIniPath, and the result is used for the lookup.
    ''' </summary>
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpdefault As String, ByVal lpFilename As String, ByVal PF_i As Integer) As String
        Return PF(PF_i).IniReadValue(lpApplicationName, PF(PF_i).Backup_FixRealPathToIniPath(lpKeyName), lpdefault, lpFilename)
    End Function



    ''' <summary>
    ''' Reports 64-bit when "ProgramFilesDir (x86)" is non-empty under CurrentVersion or under its
    ''' Wow6432Node copy. Any exception, including a missing key, yields False.
    ''' </summary>
    Public ReadOnly Property System_OSPlatformIsX64 As Boolean

        Get
            Try
                Dim temp As String = ""
                Using cvKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion", False)
                    temp = cvKey.GetValue("ProgramFilesDir (x86)", "")
                End Using
                If temp = "" Then
                    Using wowKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion", False)
                        temp = wowKey.GetValue("ProgramFilesDir (x86)", "")
                    End Using
                    If temp = "" Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try

        End Get


    End Property


    Public Function OpenLocalMachineReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As RegistryKey
        ' Upper-casing with the invariant culture lets the "SOFTWARE" prefix tests below match
        ' paths written in any case.
        RegPath = RegPath.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        Dim temp As Microsoft.Win32.RegistryKey = Nothing

        Try
            If System_OSPlatformIsX64 Then
                ' On OS version 6.0 the path is opened as given, without a WOW6432Node rewrite.
                If Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor = 0 Then
                    Try
                        temp = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                        Exit Try
                    Catch ex As Exception
                        temp = Nothing
                    End Try
                ElseIf RegPath.StartsWith("SOFTWARE") Then
                    If RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then

                    Else
                        If RegPath = "SOFTWARE" Then
                        ElseIf RegPath.Length >= 9 Then
                            ' Example: "SOFTWARE\OBSAZA\X" becomes "\OBSAZA\X" and then
                            ' "SOFTWARE\WOW6432NODE\OBSAZA\X". A bare "SOFTWARE" is left
                            ' unchanged.
                            RegPath = RegPath.Substring(8)
                            RegPath = "SOFTWARE\WOW6432NODE" & RegPath
                        End If
                        Try
                            temp = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                        Catch ex As Exception
                            temp = Nothing
                        End Try
                    End If
                End If
            Else
                temp = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            End If
        Catch ex As Exception

        End Try

        ' Fallback: reopen the path as it now stands, then try the WOW6432Node form of a SOFTWARE
        ' path. This also applies on 32-bit systems. If nothing opens, the result is Nothing, and
        ' the caller must dispose any key it receives.
        If temp Is Nothing Then
            temp = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            If temp Is Nothing Then
                If Not RegPath.StartsWith("SOFTWARE") Then
                Else
                    If RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then

                    Else
                        If RegPath = "SOFTWARE" Then
                        ElseIf RegPath.Length >= 9 Then
                            RegPath = RegPath.Substring(8)
                            RegPath = "SOFTWARE\WOW6432NODE" & RegPath
                        End If
                        Try
                            temp = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                        Catch ex As Exception
                            temp = Nothing
                        End Try
                    End If
                End If
            End If
        End If
        Return temp
    End Function

    Private Sub GetWork_PF()
        Dim temp As String = ""
        Dim atype As String = ""
        Dim allvalue() As String

        Using productKey As RegistryKey = OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product", False)
            allvalue = productKey.GetValueNames
        End Using

        If allvalue Is Nothing Then
        ElseIf allvalue.Length = 0 Then
        Else
            ' The array is sized once to the number of value names, and each name's data becomes
            ' one entry.
            ReDim PF(0 To allvalue.Length - 1)
            Dim i As Integer = 0
            For Each atype In allvalue
                Using valueKey As RegistryKey = OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\Product", False)
                    ' Each value's data is read as a string and lower-cased with the current
                    ' culture. A missing value gives an empty string.
                    temp = valueKey.GetValue(atype, "").ToString.ToLower(System.Globalization.CultureInfo.CurrentCulture)
                End Using
                PF(i) = obsaZaDLL.PublicFunction.GetNewPF("200809170900", temp)
                i += 1
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds PF only when it is absent, empty, or has no first entry, so repeated calls reuse the
    ''' existing array. Exceptions during the build are discarded.
    ''' </summary>
    Public Sub NewPublicFunction()
        Try
            If PF Is Nothing Then
                GetWork_PF()
            ElseIf PF.Length = 0 Then
                GetWork_PF()
            ElseIf PF(0) Is Nothing Then
                GetWork_PF()
            End If
        Catch ex As Exception

        End Try
    End Sub


#End Region
End Module
