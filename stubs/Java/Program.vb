' Stands in for Java (javaw.exe) running the game: reads the command line as a JVM would,
' checks the class path and natives folder, and writes the arguments to <gameDir>/logs/latest.log.
' Started as "/s /l <log>" it stands in for the Java installer: it copies itself to bin/javaw.exe of a
' JRE folder, registers that folder as JavaHome in the registry and writes its steps to <log>.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Module Program
    ' javaw.exe [-cp <path>] [-Djava.library.path=<folder>] [-options...] <main class> [game arguments...]
    Function Main(ByVal args() As String) As Integer
        If args.Length = 3 AndAlso args(0) = "/s" AndAlso args(1) = "/l" Then Return Install(args(2))
        Dim ClassPath As New List(Of String), Natives As String = Nothing
        Dim I = 0
        Do While I < args.Length AndAlso args(I).StartsWith("-")
            If (args(I) = "-cp" OrElse args(I) = "-classpath") AndAlso I + 1 < args.Length Then
                I += 1
                ClassPath.AddRange(args(I).Split({Path.PathSeparator}, StringSplitOptions.RemoveEmptyEntries))
            ElseIf args(I).StartsWith("-Djava.library.path=") Then
                Natives = args(I).Substring("-Djava.library.path=".Length).Trim(""""c)
            End If
            I += 1
        Loop
        Dim MainClass = args(I)

        For Each Entry In ClassPath
            If Not File.Exists(Entry) AndAlso Not Directory.Exists(Entry) Then Return Fail(Entry)
        Next
        If Natives IsNot Nothing AndAlso Not Directory.Exists(Natives) Then Return Fail(Natives)

        Dim GameDir = "."
        For J = I + 1 To args.Length - 2
            If args(J) = "--gameDir" Then GameDir = args(J + 1) : Exit For
        Next
        Dim Logs = Path.Combine(GameDir, "logs")
        Directory.CreateDirectory(Logs)
        File.WriteAllLines(Path.Combine(Logs, "latest.log"), args)
        Console.WriteLine("Game started: " & MainClass)
        Return 0
    End Function

    ' The log is UTF-16, as the launcher reads it while the installer runs.
    Private Function Install(ByVal Log As String) As Integer
        Dim Jre = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Java", "jre7")
        Using W As New StreamWriter(New FileStream(Log, FileMode.Append, FileAccess.Write, FileShare.ReadWrite), New UnicodeEncoding(False, False)) With {.AutoFlush = True}
            W.WriteLine("Installing Java to " & Jre)
            Directory.CreateDirectory(Path.Combine(Jre, "bin"))
            File.Copy(Reflection.Assembly.GetEntryAssembly().Location, Path.Combine(Jre, "bin", "javaw.exe"), True)
            W.WriteLine("Registering JavaHome")
            Registry.LocalMachine.CreateSubKey("SOFTWARE\JavaSoft\Java Runtime Environment\1.7").SetValue("JavaHome", Jre)
            W.WriteLine("Java is installed")
        End Using
        Return 0
    End Function

    Private Function Fail(ByVal Entry As String) As Integer
        Console.WriteLine("Exception in thread ""main"" java.lang.NoClassDefFoundError: " & Entry)
        Return 1
    End Function
End Module
