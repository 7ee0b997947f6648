Imports System.Net
Imports System.Reflection
''' <summary>
''' What the tests share: the launcher started behind Key.Check as My.Application's Startup does
''' (lang_init, BaseMain.Init) with the Java stand-in registered and downloads going to the HTTP
''' stand-in, a fresh game folder a test, and message boxes answered and recorded.
''' </summary>
Module Kit
    Friend Const HttpPort As Integer = 18080
    Friend Www As String = Path.Combine(Path.GetTempPath, "mcbn-www")
    Friend Boxes As New List(Of String)
    ''' <summary>The button each message box gets: "Yes" or "No" (an OK box gets OK).</summary>
    Friend Answer As String = "Yes"
    ''' <summary>When set, each download dialog is cancelled as the user would.</summary>
    Friend CancelDownloads As Boolean
    Private Ticker As Timer
    Private Seen As New HashSet(Of Form)

    ''' <summary>The main form, as the launcher's code reaches it on this thread.</summary>
    Friend Function Main() As Frmmain
        Return Global.MCLauncherBNLite.My.MyProject.Forms.Frmmain
    End Function

    ''' <summary>Makes a new folder holding .minecraft/, the launcher's current directory.</summary>
    Friend Function NewGame() As String
        If Ticker Is Nothing Then Start()
        Dim Dir As String = Path.Combine(Path.GetTempPath, "mcbn-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir & "/.minecraft")
        Environment.CurrentDirectory = Dir
        Boxes.Clear()
        ' Under Mono a dialog after a message box of another thread can leave the main form disabled.
        Main.Enabled = True
        Answer = "Yes"
        CancelDownloads = False
        Return Dir
    End Function

    Private Sub Start()
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        RegisterJava()
        Directory.CreateDirectory(Www)
        Call New HttpStub.Server(Www, HttpPort).Start()
        Call New UpdateStub.Server(Www).Start()
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", HttpPort) With {.BypassProxyOnLocal = True}
        lang_init()
        BaseMain.Init()
        Ticker = New Timer With {.Interval = 100}
        AddHandler Ticker.Tick, AddressOf Tick
        Ticker.Start()
    End Sub

    ''' <summary>Registers the Java stand-in as the only Java, as BaseMain.Init then finds it.</summary>
    Friend Sub RegisterJava()
        Dim Jre As String = Path.Combine(Path.GetTempPath, "mcbn-jre")
        Directory.CreateDirectory(Jre & "/bin")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "javaw.exe"), Jre & "/bin/javaw.exe", True)
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\JavaSoft", False)
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\JavaSoft\Java Runtime Environment\1.8").SetValue("JavaHome", Jre)
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            If Seen.Contains(f) OrElse Not f.Visible Then Continue For
            If f.GetType.Name = "MessageBoxForm" Then
                Seen.Add(f)
                Boxes.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                For Each b As Button In f.Controls.OfType(Of Button)
                    If b.Text = Answer OrElse b.Text = "OK" Then b.PerformClick()
                Next
            ElseIf TypeOf f Is FrmDownLoad AndAlso CancelDownloads Then
                Seen.Add(f)
                ' Clicked from the message loop: a message box in a timer's Tick would stop the timer.
                f.BeginInvoke(New Action(AddressOf CType(f, FrmDownLoad).Button1.PerformClick))
            ElseIf TypeOf f Is Diagnosis AndAlso f.Modal Then
                Seen.Add(f)
                Boxes.Add(CType(f, Diagnosis).TextBox1.Text)
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>Pumps messages until Done answers True, for at most 20 seconds.</summary>
    Friend Function WaitFor(ByVal Done As Func(Of Boolean)) As Boolean
        Dim Until As Date = Now.AddSeconds(20)
        While Not Done() AndAlso Now < Until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return Done()
    End Function

    Friend Sub Put(ByVal FilePath As String, Optional ByVal Text As String = "x")
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FilePath)))
        File.WriteAllText(FilePath, Text)
    End Sub
End Module
