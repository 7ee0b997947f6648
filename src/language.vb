Imports System.Globalization
''' <summary>
''' The texts that the forms and modules show, by number. lang_init picks Simplified Chinese for a
''' Chinese user interface and English otherwise; a number that no text uses stays empty.
''' </summary>
Module language
    Friend Enum LanguageType
        ERR同意协议失败 = 0
        Msg检测到Java已安装 = 1
        ERR无法在线安装Java = 2
    End Enum
    ''' <summary>
    ''' This holds the full culture name, such as "zh-TW", while the table is chosen by the
    ''' two-letter language alone, so "zh-TW" also gets zh.
    ''' </summary>
    Friend lang As String
    ''' <summary>
    ''' Nothing until lang_init runs, so any text looked up before then throws.
    ''' </summary>
    Friend LangStr() As String

    ''' <summary>
    ''' zh and en both hold 39 entries in the same order, so one number picks the same message in
    ''' either. A new text must go at the same position in both, and empty strings keep the
    ''' positions that no text uses.
    ''' </summary>
    Private ReadOnly zh() As String = {
        "此系统版本过旧，无法运行本程序！",
        "检测到Java已安装！",
        "无法在线安装Java！是否打开Java下载页面手动安装？",
        "没有错误信息，也没有找到游戏日志。",
        "显卡驱动不支持OpenGL，请更新显卡驱动！",
        "游戏异常退出！是否发送日志进行诊断？",
        "无法识别服务器的回复。",
        "下载完整版",
        "", "",
        "确定要取消下载吗？",
        "此版本需要更新的启动器！",
        "未知的库条目：",
        "无法读取规则！",
        "网络错误，下载失败！",
        "数据在文件完整到达前结束！",
        "",
        "正在连接服务器……",
        "正在发送日志……",
        "关闭",
        "复制",
        "正在下载 %1",
        "当前文件",
        "全部文件",
        "取消",
        "旧版本",
        "没有找到游戏版本！",
        "启动",
        "",
        "请输入用户名！",
        "无法读取版本的JSON文件！",
        "Java文件夹中没有javaw！是否打开Java下载页面？",
        "没有64位Java，内存限制为1280MB！是否打开Java下载页面？",
        "",
        "无法解压更新！",
        "启动中……",
        "", "",
        "正在安装 %1"}
    Private ReadOnly en() As String = {
        "This version of the system is too old to run the program!",
        "Java is installed!",
        "Java cannot be installed online! Open the Java download page to install it by hand?",
        "There is no error text, and no game log was found.",
        "The graphics driver does not support OpenGL. Please update it!",
        "The game ended with an error! Send the log for diagnosis?",
        "The server's answer was not understood.",
        "Get the full version",
        "", "",
        "Cancel the download?",
        "This version needs a newer launcher!",
        "Unknown library entry: ",
        "A rule cannot be read!",
        "Network error, the download failed!",
        "The data ended before the whole file arrived!",
        "",
        "Connecting to the server...",
        "Sending the log...",
        "Close",
        "Copy",
        "Downloading %1",
        "This file",
        "All files",
        "Cancel",
        "Old version",
        "No game version was found!",
        "Launch",
        "",
        "Please enter a user name!",
        "The version's JSON cannot be read!",
        "javaw is missing from the Java folder! Open the Java download page?",
        "No 64-bit Java: memory is held to 1280 MB! Open the Java download page?",
        "",
        "The update could not be unpacked!",
        "Launching...",
        "", "",
        "Installing %1"}

    Friend Sub lang_init()
        lang = CultureInfo.CurrentUICulture.Name
        If CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "zh" Then
            LangStr = zh
        Else
            LangStr = en
        End If
        ' Entry 27 is "启动" or "Launch", and entry 7 is "下载完整版" or "Get the full version", in the
        ' two tables.
        Frmmain.Button1.Text = LangStr(27)
        Frmmain.Label3.Text = LangStr(7)
    End Sub
End Module
