''' <summary>
''' Holds the launcher's shared state and startup. Init resolves the program folder, reads the CPU
''' architecture into X, finds installed Java runtimes in the registry and stores them in Java,
''' picks an OS tag and loads saved settings. CheckJava relies on X already being set. When no
''' runtime key exists, CheckJava calls DownJava, which reassigns Java itself, and then returns that
''' field. Runtime lists come from CheckReg, which calls GetJavaInfo once per registry subkey;
''' _JavaState then chooses default javaw paths from those lists.
''' </summary>
Module BaseMain
    ''' <summary>
    ''' Identifies one runtime by its architecture and its position in Java's X64 or X86 array.
    ''' ToString resolves this against the module-level Java at call time, so the result follows any
    ''' later reassignment of Java.
    ''' </summary>
    Friend Structure JavaMap
        Private X As PROCESSORState
        Private index As Long
        Public Overrides Function ToString() As String
            ' Err with index 0 means the default runtime. Err with any other index falls through
            ' to the X86 list, as X86 does.
            If X = BaseMain.PROCESSORState.Err AndAlso index = 0 Then Return Java.DefaultJavaw
            If X = PROCESSORState.X64 Then Return Java.X64(index).Path
            Return Java.X86(index).Path
        End Function
        Friend Function GetX() As PROCESSORState
            Return X
        End Function
        Public Sub New(ByVal X As PROCESSORState, ByVal index As Long)
            Me.X = X
            Me.index = index
        End Sub
    End Structure
    Friend Enum VersionType
        [Alpha] = 0
        [Beta] = 1
        [Reless] = 2
        推荐版本 = 128
    End Enum
    Friend Structure UrlPort
        Dim Url As String
        Dim Port As UInt16
    End Structure
    Friend Enum FileType
        htm = 0
        Zip = 1
        Exe = 2
        RAR = 3
    End Enum
    Friend Enum MsgInfo
        j简体中文 = 0
        f繁体中文 = 1
        e英语 = 2
    End Enum
    Friend Structure UDI
        Dim Suc As Byte
        Dim NeedUpdate As Boolean
        Dim UpdateInfo() As _UpdateInfo
    End Structure
    Friend Structure _UpdateInfo
        Dim NewVersion As String
        Dim VersionType As VersionType
        Dim FileType As FileType
        Dim MsgInfo As MsgInfo
        Dim Message As String
        Dim FileUrl As String
    End Structure

    Friend Enum Virtual
        NotExist = 0
        [True] = 1
        [False] = 2
    End Enum
    Friend Enum MC_info_ As Byte
        Notanalyse = 0
        old = 1
        Legacy = 2
        V16 = 4
        err = 128
    End Enum
    Friend Class _MC_info
        Friend Path As String
        Friend Java As String
        Friend Cmd As String
        Friend Args As String
        Friend Info As MC_info_
        Friend ID As String
        Friend time As String
        Friend releaseTime As String
        Friend type As String
        Friend processArguments As String
        Friend minecraftArguments As String
        Friend minimumLauncherVersion As String
        Friend libraries() As Libs
        Friend mainClass As String
        Friend JSONPath As String
        Friend Assets As String
        Friend Virtual As Virtual
        Friend inheritsFrom As String
        Friend inheritsIndex As Integer
        Friend jar As String
        Friend Name As String
    End Class


    Friend Structure mc_Native
        Public linux As String
        Public windows As String
        Public osx As String
        Public exclude() As String
        Public [Is] As Boolean
    End Structure
    Friend Structure mc_rule
        Public has As Boolean
        Public action As Boolean
        Public osname As String
        Public osver As String
    End Structure
    Friend Structure Libs
        Public Name As String
        Public Url As String
        Public serverreq As Boolean
        Public comment As String
        Public IsOk As Boolean
        Public checksums As String
        Public clientreq As Boolean
        Public Native As mc_Native
        Public rules As mc_rule
        ''' <summary>
        ''' MemberwiseClone copies the boxed structure field by field, so the copy shares
        ''' reference-type members, such as the Native.exclude array, with the original.
        ''' </summary>
        Public Function Clone() As Libs
            Return DirectCast(MemberwiseClone(), Libs)
        End Function
    End Structure
    Friend Enum DownLoadProcessState
        Sleep = 0
        Forge = 1
        [Str] = 2
    End Enum
    Friend Structure _JavaInfo
        Friend Path As String
        Friend Version As String
        Public Sub New(ByVal Path As String, ByVal Version As String)
            Me.Path = Path
            Me.Version = Version
        End Sub
    End Structure
    Friend Structure _JavaState
        Friend X86() As _JavaInfo
        Friend X64() As _JavaInfo
        Friend X64Javaw As String
        Friend X86Javaw As String
        Friend DefaultJavaw As String
        Friend None As Boolean
        Friend HasX86 As Boolean
        Friend HasX64 As Boolean
        ''' <summary>
        ''' Scans each list from its last entry backwards and keeps the first path that is not
        ''' "BadFile". For example, {"BadFile", "C:/a/bin/javaw.exe", "BadFile"} skips index 2 and
        ''' picks index 1. DefaultJavaw is set by the X86 scan and then overwritten by the X64 scan,
        ''' so the x64 choice wins when one exists.
        ''' </summary>
        Public Sub New(ByVal None As Boolean, Optional ByVal X86() As _JavaInfo = Nothing, Optional X64() As _JavaInfo = Nothing)
            Me.None = None
            Me.X86 = X86
            Me.X64 = X64
            HasX64 = True
            HasX86 = True
            X86Javaw = ""
            X64Javaw = ""
            DefaultJavaw = ""
            If X86 IsNot Nothing Then
                For I As Integer = UBound(X86) To 0 Step -1
                    If X86(I).Path = "BadFile" Then
                        Continue For
                    End If
                    X86Javaw = X86(I).Path
                    DefaultJavaw = X86Javaw
                    Exit For
                Next
            End If
            If X64 IsNot Nothing Then
                For I As Integer = UBound(X64) To 0 Step -1
                    If X64(I).Path = "BadFile" Then
                        Continue For
                    End If
                    X64Javaw = X64(I).Path
                    DefaultJavaw = X64Javaw
                    Exit For
                Next
            End If
            ' HasX86 and HasX64 start True and are cleared only when no usable path was found.
            ' With both cleared, None is forced to True even if the caller passed False.
            If X86Javaw = "" Then HasX86 = False
            If X64Javaw = "" Then HasX64 = False
            If HasX86 = False And HasX64 = False Then
                Me.None = True
            End If
        End Sub
    End Structure
    Friend Enum PROCESSORState As Byte
        Err = 0 'error
        X86 = 32 'x86
        X64 = 64 'x64
    End Enum
    Friend Structure _SaveInfo
        Public UserName As String
        Public GUID As String
    End Structure
    Public Enum ErrInfo As Byte
        Suc = 0
        UserNotFound = 1
        PwdError = 2
        NotFound = 3
        [Error] = 4
        Exist = 5
        Data = 6
        Url = 7
        [String] = 8
        NotState = 100
        UnknowCmd = 255
    End Enum
    Friend Java As _JavaState
    ''' <summary>
    ''' Set by cmd_analyse, and it must be set before CheckJava runs because it decides which
    ''' registry keys are read.
    ''' </summary>
    Friend X As PROCESSORState
    Friend mypath As String
    Friend MC_Info As List(Of _MC_info)
    Friend SaveInfo As _SaveInfo
    Friend Const TimeOut As Integer = 5000
    Friend OSPlat As String
    Friend LauncherPath As String
    Friend UpdateInfo As UDI
    Friend UpdateURL As String = "main.raldalia.example"

    Friend MsgQ As New Queue
    Friend UTF8 As New System.Text.UTF8Encoding
    Friend Unicode As New System.Text.UnicodeEncoding


    Friend Function IIfPath(ByVal Path As String) As String
        ' Guarantees a trailing slash: "C:/Java" becomes "C:/Java/", while "C:/Java/" is left
        ' unchanged.
        Return IIf(Right(Path, 1) = "/", Path, Path & "/")
    End Function
    Friend Sub Init()
        mypath = IIfPath(My.Application.Info.DirectoryPath)
        X = cmd_analyse()
        Java = CheckJava()

        UpdateInfo.Suc = 0
        MC_Info = New List(Of _MC_info)
        ' The three tags match the linux, windows and osx fields of mc_Native. Any other platform
        ' value leaves OSPlat unchanged.
        Select Case Environment.OSVersion.Platform
            Case PlatformID.MacOSX
                OSPlat = "osx"
            Case PlatformID.Unix
                OSPlat = "linux"
            Case PlatformID.Win32NT, PlatformID.Win32S, PlatformID.Win32Windows, PlatformID.WinCE, PlatformID.Xbox
                OSPlat = "windows"
        End Select
        Load_Setting()
    End Sub

    Private Function cmd_analyse() As PROCESSORState
        ' Any value other than x86 or amd64, including an unset variable, yields Err.
        Dim val As String = LCase(Environ("PROCESSOR_ARCHITECTURE"))
        If val = "x86" Then
            Return PROCESSORState.X86
        ElseIf val = "amd64" Then
            Return PROCESSORState.X64
        Else
            Return PROCESSORState.Err
        End If
    End Function

    Public Function GetWinVer() As String
        ' Maps the major and minor parts of the version string to a tag. For example, "6.1.7601"
        ' gives major 6 and minor 1, so "win7", while major 10 falls to Case Else and gives
        ' "future".
        Dim info() As String = My.Computer.Info.OSVersion.Split(".")
        Select Case My.Computer.Info.OSPlatform
            Case "Win32S", "Win32Windows", "Win32NT"
                Select Case Val(info(0))
                    Case 1, 2, 3
                        ' Majors 1 to 3 show a message, and End terminates the whole program here.
                        MsgBox(language.LangStr(LanguageType.ERR同意协议失败))
                        End
                    Case 4
                        Return "win9x"
                    Case 5
                        Select Case Val(info(1))
                            Case 0
                                Return "win2k"
                            Case Else
                                Return "winxp"
                        End Select
                    Case 6
                        Select Case Val(info(1))
                            Case 0
                                Return "vista"
                            Case 1
                                Return "win7"
                            Case 2
                                Return "win8"
                            Case 3
                                Return "win8.1"
                            Case 4
                                Return "win10"
                            Case Else
                                Return "future"
                        End Select
                    Case Else
                        Return "future"
                End Select
            Case "WinCE"
                Return "CE"
            Case "Unix"
                Return "unix"
            Case "Xbox"
                Return "xbox"
            Case "MacOSX"
                Return "mac"
            Case Else
                Return My.Computer.Info.OSPlatform
        End Select
        Return ""
    End Function

    Friend Function CheckJava() As _JavaState
        ' RegPath reads the main JavaSoft key. RegPath2 reads its Wow6432Node copy, which holds
        ' 32-bit software on 64-bit Windows.
        Dim RegPath As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\JavaSoft\Java Runtime Environment")
        Dim RegPath2 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\JavaSoft\Java Runtime Environment")
        Select Case X
            ' On x64 or unknown architectures, the Wow6432Node list becomes the X86 list and the
            ' main key's list becomes X64. On x86, only the main key is read, as the X86 list.
            Case PROCESSORState.Err, PROCESSORState.X64
                If RegPath Is Nothing Then
                    If RegPath2 Is Nothing Then
                        ' DownJava reassigns the module field Java, and that value is what gets
                        ' returned here.
                        DownJava()
                        Return Java
                    Else
                        Return New _JavaState(False, CheckReg(RegPath2))
                    End If
                Else
                    If RegPath2 Is Nothing Then
                        Return New _JavaState(False, Nothing, CheckReg(RegPath))
                    Else
                        Return New _JavaState(False, CheckReg(RegPath2), CheckReg(RegPath))
                    End If
                End If
            Case Else
                If RegPath Is Nothing Then
                    DownJava()
                    Return Java
                Else
                    Return New _JavaState(False, CheckReg(RegPath))
                End If
        End Select
    End Function

    ''' <summary>
    ''' The InstallJava(True) result decides the path. On success, the registry is scanned again
    ''' through CheckJava, which can reach DownJava again if still nothing is found. On failure,
    ''' Java is marked as having no runtime before the manual download page is offered.
    ''' </summary>
    Friend Sub DownJava()
        If BaseAuto.InstallJava(True) Then
            MsgBox(language.LangStr(LanguageType.Msg检测到Java已安装))
            Java = CheckJava()
        Else
            Java = New _JavaState(True)
            If MsgBox(language.LangStr(LanguageType.ERR无法在线安装Java), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Process.Start("http://www.java.com/zh_CN/download/manual.jsp")
            End If
        End If
    End Sub
    Friend Function CheckReg(ByVal RegPath As Microsoft.Win32.RegistryKey) As _JavaInfo()
        Dim Info() As _JavaInfo = New _JavaInfo(0) {}
        ' Last is the index of the last kept entry, starting at -1 before any subkey.
        Dim Last As Long = -1
        For Each Ver As String In RegPath.GetSubKeyNames
            Last += 1
            ' Grows the array in steps of ten: at Last = 0 it becomes 11 slots, at Last = 10 it
            ' becomes 21. A reused index hitting the same multiple again only repeats the same
            ' size.
            If Last Mod 10 = 0 Then
                ReDim Preserve Info(Last + 10)
            End If
            ' GetJavaInfo reopens the key under LocalMachine, so the hive prefix is stripped from
            ' the full name. For example, "HKEY_LOCAL_MACHINE\SOFTWARE\JavaSoft\Java Runtime
            ' Environment" becomes "SOFTWARE\JavaSoft\Java Runtime Environment".
            Info(Last) = GetJavaInfo(RegPath.Name.Replace("HKEY_LOCAL_MACHINE\", ""), Ver)
            ' An empty Path is discarded by stepping Last back, so the next subkey overwrites that
            ' slot. "BadFile" entries stay in the array.
            If Info(Last).Path = "" Then
                Last -= 1
            End If
        Next
        ' Trims to the used count. With no usable subkey Last stays -1, which leaves an empty
        ' array whose UBound is -1.
        ReDim Preserve Info(Last)
        Return Info
    End Function

    ''' <summary>
    ''' Returns one of three shapes. It gives the javaw.exe path with the version, or "BadFile" with
    ''' the version when JavaHome lacks bin/javaw.exe. It gives an empty Path and Version when the
    ''' key or value is missing or blank, or when reading throws. For example, JavaHome
    ''' "C:/Java/jre" gives "C:/Java/jre/bin/javaw.exe".
    ''' </summary>
    Friend Function GetJavaInfo(ByVal RegPath As String, ByVal Version As String) As _JavaInfo
        Try
            Dim Reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegPath & "\" & Version)
            Dim Value As String = CStr(Reg.GetValue("JavaHome"))
            Reg.Close()
            If Value Is Nothing Then
                Return New _JavaInfo("", "")
            End If
            If Value.Trim = "" Then
                Return New _JavaInfo("", "")
            End If
            If My.Computer.FileSystem.FileExists(IIfPath(Value) & "bin/javaw.exe") = True Then
                Return New _JavaInfo(IIfPath(Value) & "bin/javaw.exe", Version)
            Else
                Return New _JavaInfo("BadFile", Version)
            End If
        Catch ex As Exception
            Return New _JavaInfo("", "")
        End Try
    End Function
    Friend Sub Load_Setting()
        Try
            ' With nothing stored, GetSetting returns the default string "Nothing" rather than an
            ' empty name.
            SaveInfo.UserName = GetSetting("raldalia", "MCLauncherBN", "UserName", "Nothing")
        Catch ex As Exception
            SaveInfo.UserName = System.Environment.UserName.Split("\")(UBound(System.Environment.UserName.Split("\"))).Split("@")(0)
        End Try
        Try
            ' A missing GUID gets a fresh one, and a stored "nothing" in any casing is replaced
            ' too. Neither is written back until Save_Setting runs.
            SaveInfo.GUID = GetSetting("raldalia", "MCLauncherBN", "GUID", System.Guid.NewGuid.ToString)
            If SaveInfo.GUID.ToLower = "nothing" Then
                SaveInfo.GUID = System.Guid.NewGuid.ToString
            End If
        Catch ex As Exception
            SaveInfo.GUID = System.Guid.NewGuid.ToString
        End Try
    End Sub
    Friend Sub Save_Setting()
        ' With an empty UserName nothing is saved, and that includes the GUID.
        If SaveInfo.UserName = "" Then Exit Sub
        SaveSetting("raldalia", "MCLauncherBN", "UserName", SaveInfo.UserName)
        SaveSetting("raldalia", "MCLauncherBN", "GUID", SaveInfo.GUID)
    End Sub

End Module
