''' <summary>
''' What a version of the 1.6 and later format reads at launch: its game jar and the libraries that
''' apply here, its parent's too for an inheriting version.
''' </summary>
Module BaseLibraries
    Private Const JarUrl As String = "http://s3.amazonaws.com/Minecraft.Download/versions/"
    Private Const LibUrl As String = "https://libraries.minecraft.net/"

    Friend Function Downlibraries(ByVal Index As Integer, ByVal Jar As Boolean, ByVal Name As String, ByVal Force As Boolean, ByVal Down As Queue) As Boolean
        Return Downlibraries(MC_Info(Index), Jar, Name, Force, Down)
    End Function

    ''' <summary>
    ''' Fetches the game jar (Jar) and the libraries that apply here (Libraries) where they are
    ''' missing, or all of them with Force. The files are added to Down where it is given, else
    ''' they go through one FrmDownLoad. Answers False where the user cancelled it.
    ''' </summary>
    Friend Function Downlibraries(ByVal Info As _MC_info, ByVal Jar As Boolean, ByVal Name As String, ByVal Force As Boolean, ByVal Down As Queue, Optional ByVal Libraries As Boolean = False) As Boolean
        Dim q As Queue = If(Down, New Queue)
        If Jar Then
            Dim Ver As String = GameJar(Info, Name)
            If Force OrElse Not My.Computer.FileSystem.FileExists(JarPath(Ver)) Then
                q.Enqueue(JarUrl & Ver & "/" & Ver & ".jar")
                q.Enqueue(JarPath(Ver))
            End If
        End If
        If Libraries Then
            For Each L As Libs In AppliedLibs(Info)
                If Force OrElse Not My.Computer.FileSystem.FileExists(".minecraft/libraries/" & GetPath(L.Name)) Then
                    q.Enqueue(If(L.Url = "", LibUrl, L.Url) & GetPath(L.Name))
                    q.Enqueue(".minecraft/libraries/" & GetPath(L.Name))
                End If
            Next
        End If
        If Down IsNot Nothing OrElse q.Count = 0 Then Return True
        Dim d As New FrmDownLoad(q, "libraries", Nothing)
        d.Start()
        d.Close()
        Return Not d.IsAbort
    End Function

    ''' <summary>The version whose jar the game runs: the one that jar or inheritsFrom names, else Name.</summary>
    Friend Function GameJar(ByVal Info As _MC_info, ByVal Name As String) As String
        If Info.jar <> "" Then Return Info.jar
        If Info.inheritsFrom <> "" Then Return Info.inheritsFrom
        Return Name
    End Function

    Friend Function JarPath(ByVal Ver As String) As String
        Return ".minecraft/versions/" & Ver & "/" & Ver & ".jar"
    End Function

    ''' <summary>The version's parent, read from its JSON where it is not yet; Nothing where there is none.</summary>
    Friend Function GetParent(ByVal Info As _MC_info) As _MC_info
        If Info.inheritsFrom = "" OrElse Info.inheritsIndex < 0 Then Return Nothing
        Dim Parent As _MC_info = MC_Info(Info.inheritsIndex)
        If Parent.Info = MC_info_.Notanalyse Then
            MC_Info(Info.inheritsIndex) = json_analyse(My.Computer.FileSystem.ReadAllText(Parent.JSONPath), Parent.JSONPath)
        End If
        Return MC_Info(Info.inheritsIndex)
    End Function

    ''' <summary>
    ''' The libraries, less the native ones, whose rules allow OSPlat: the version's own, then its
    ''' parents'.
    ''' </summary>
    Friend Function AppliedLibs(ByVal Info As _MC_info) As List(Of Libs)
        Dim rt As New List(Of Libs)
        While Info IsNot Nothing
            If Info.libraries IsNot Nothing Then
                For Each L As Libs In Info.libraries
                    If L.Native.Is Then Continue For
                    If L.rules.has AndAlso L.rules.osname <> "" AndAlso L.rules.action <> (L.rules.osname = OSPlat) Then Continue For
                    rt.Add(L)
                Next
            End If
            Info = GetParent(Info)
        End While
        Return rt
    End Function
End Module
