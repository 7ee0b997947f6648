''' <summary>
''' The game's assets: the objects that an asset index lists, and the version an inheriting
''' version names.
''' </summary>
Module resources
    Private Const ResUrl As String = "http://resources.download.minecraft.net/"
    ''' <summary>
    ''' Fetches each object of the index that is missing at .minecraft/assets/objects/xx/hash
    ''' through one FrmDownLoad (when Down is True). For a virtual index each object is also put at
    ''' .minecraft/assets/virtual/Assets/name. Answers whether the index is virtual.
    ''' </summary>
    Friend Function ProcessResFile(ByVal Assets As String, ByVal IndexStr As String, ByVal Down As Boolean) As Boolean
        Dim Index As New JSON With {.JSONStr = IndexStr}
        Dim IsVirtual As Boolean = False
        Dim Objects As JSON.JSONObject = Nothing
        For i As Integer = 0 To Index.k.Strings.Length - 1
            Select Case Index.k.Strings(i)
                Case "virtual" : IsVirtual = (Index.k.Values(i).Strings = "true")
                Case "objects" : Objects = Index.k.Values(i).Objects
            End Select
        Next
        If Objects Is Nothing Then Return IsVirtual
        Dim q As New Queue
        For i As Integer = 0 To Objects.Strings.Length - 1
            Dim Hash As String = ""
            For j As Integer = 0 To Objects.Values(i).Objects.Strings.Length - 1
                If Objects.Values(i).Objects.Strings(j) = "hash" Then Hash = Objects.Values(i).Objects.Values(j).Strings
            Next
            Dim ObjPath As String = ".minecraft/assets/objects/" & Left(Hash, 2) & "/" & Hash
            Dim VirtualPath As String = ".minecraft/assets/virtual/" & Assets & "/" & Objects.Strings(i)
            If Not My.Computer.FileSystem.FileExists(ObjPath) Then
                q.Enqueue(ResUrl & Left(Hash, 2) & "/" & Hash)
                q.Enqueue(If(IsVirtual, ObjPath & ";" & VirtualPath, ObjPath))
            ElseIf IsVirtual AndAlso Not My.Computer.FileSystem.FileExists(VirtualPath) Then
                My.Computer.FileSystem.CopyFile(ObjPath, VirtualPath, True)
            End If
        Next
        If Down AndAlso q.Count > 0 Then
            Dim d As New FrmDownLoad(q, "assets", Nothing)
            d.Start()
            d.Close()
        End If
        Return IsVirtual
    End Function

    ''' <summary>Sets inheritsIndex to the MC_Info index of the version that inheritsFrom names, else -1.</summary>
    Friend Sub GetVersionIndex(ByRef rt As BaseMain._MC_info)
        rt.inheritsIndex = -1
        If rt.inheritsFrom = "" Then Exit Sub
        For i As Integer = 0 To MC_Info.Count - 1
            ' A listed version keeps its folder name until it is analysed, and then has its id.
            If MC_Info(i).Name = rt.inheritsFrom OrElse MC_Info(i).ID = rt.inheritsFrom Then
                rt.inheritsIndex = i
                Exit Sub
            End If
        Next
    End Sub
End Module
