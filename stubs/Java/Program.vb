' Stands in for Java (javaw.exe) running the game: reads the command line as a JVM would,
' checks the class path and natives folder, and writes the arguments to <gameDir>/logs/latest.log.
Imports System.IO

Module Program
    ' javaw.exe [-cp <path>] [-Djava.library.path=<folder>] [-options...] <main class> [game arguments...]
    Function Main(ByVal args() As String) As Integer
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

    Private Function Fail(ByVal Entry As String) As Integer
        Console.WriteLine("Exception in thread ""main"" java.lang.NoClassDefFoundError: " & Entry)
        Return 1
    End Function
End Module
