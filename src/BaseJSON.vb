' Reads the text of a version JSON into a BaseMain._MC_info record. json_analyse sets defaults and
' then walks the top-level keys. It passes each library's natives, extract and rules values to
' GetNatives, GetExtract and Getrules, and Getrules uses GetOSInfo for OS details. Problems are
' shown with MsgBox using LangStr messages, and parsing mostly carries on. Only an empty top-level
' object or a too-high minimumLauncherVersion returns an err record early. Otherwise the asset
' index file sets the Virtual flag, GetVersionIndex receives the finished record, and GetPath
' separately turns a colon-separated library name into a relative jar path.
Imports System

Module BaseJSON
#Region "解析JSON文件"
#Region "将单个Json文件转化为Mc_Info"
    ''' <summary>
    ''' JsonPath is only stored on the record. On the early err returns it stays unset and
    ''' GetVersionIndex is not called.
    ''' </summary>
    Friend Function json_analyse(Str As String, Optional ByVal JsonPath As String = "") As BaseMain._MC_info
        Dim json As New JSON With {.JSONStr = Str}
        Dim rt As New BaseMain._MC_info
        ' A text with no top-level keys yields a record whose only field set is Info = err.
        If json.k.Strings.Length = 0 Then
            rt.Info = BaseMain.MC_info_.err
            Return rt
        End If
        ' Defaults are set before the key loop so missing keys read as empty strings. Assets
        ' defaults to legacy, so a file without an assets key is checked later against the legacy
        ' index.
        With rt
            .Info = BaseMain.MC_info_.V16
            .Assets = "legacy"
            .Virtual = BaseMain.Virtual.NotExist
            .ID = ""
            .time = ""
            .releaseTime = ""
            .type = ""
            .processArguments = ""
            .minecraftArguments = ""
            .minimumLauncherVersion = ""
            .mainClass = ""
            .inheritsFrom = ""
            .jar = ""
        End With
        Dim i, j, k As Integer
        ' Keys are handled in the order they appear. Unknown top-level keys are ignored without a
        ' message, unlike unknown library keys.
        For i = 0 To UBound(json.k.Strings) Step +1
            Select Case json.k.Strings(i)
                Case "id" : rt.ID = json.k.Values(i).Strings
                Case "time" : rt.time = json.k.Values(i).Strings
                Case "releaseTime" : rt.releaseTime = json.k.Values(i).Strings
                Case "type" : rt.type = json.k.Values(i).Strings
                Case "processArguments"
                    rt.processArguments = json.k.Values(i).Strings
                    Select Case rt.processArguments
                        Case "legacy"
                            rt.Info = BaseMain.MC_info_.Legacy
                        Case Else : rt.Info = BaseMain.MC_info_.V16
                    End Select
                Case "minecraftArguments" : rt.minecraftArguments = json.k.Values(i).Strings.Trim() '去掉开始的空格
                Case "minimumLauncherVersion"
                    rt.minimumLauncherVersion = json.k.Values(i).Strings
                    ' Val reads the leading number, so "18" gives 18 and ends parsing with err,
                    ' while an empty or non-numeric value gives 0 and passes. Keys after this one
                    ' are then never read.
                    If Val(rt.minimumLauncherVersion) > 16 Then
                        rt.Info = BaseMain.MC_info_.err
                        MsgBox(LangStr(11) + vbNewLine + "minimumLauncherVersion: " + rt.minimumLauncherVersion + vbNewLine + rt.ID)
                        Return rt
                    End If
                Case "libraries"
                    If json.k.Values(i).Arrays.Values.Length <> 0 Then
                        ' The libraries array gets one slot per JSON element, so indexes match j.
                        ' An element that is not a non-empty object leaves its slot at default
                        ' values.
                        ReDim rt.libraries(UBound(json.k.Values(i).Arrays.Values))
                        For j = 0 To UBound(json.k.Values(i).Arrays.Values) Step +1
                            If json.k.Values(i).Arrays.Values(j).Objects.Strings.Length <> 0 Then
                                For k = 0 To UBound(json.k.Values(i).Arrays.Values(j).Objects.Strings) Step +1
                                    ' serverreq defaults to True for any library object with at
                                    ' least one key. A later serverreq key overrides it, e.g.
                                    ' "false" through CBool gives False.
                                    If k = 0 Then rt.libraries(j).serverreq = True
                                    Select Case json.k.Values(i).Arrays.Values(j).Objects.Strings(k)
                                        Case "name" : rt.libraries(j).Name = json.k.Values(i).Arrays.Values(j).Objects.Values(k).Strings
                                        Case "url" : rt.libraries(j).Url = json.k.Values(i).Arrays.Values(j).Objects.Values(k).Strings
                                        Case "serverreq" : rt.libraries(j).serverreq = CBool(json.k.Values(i).Arrays.Values(j).Objects.Values(k).Strings)
                                        Case "comment" : rt.libraries(j).comment = json.k.Values(i).Arrays.Values(j).Objects.Values(k).Strings
                                        Case "natives"
                                            GetNatives(json.k.Values(i).Arrays.Values(j).Objects.Values(k).Objects, rt.libraries(j).Native)
                                            ' Native.Is marks that the library has native data,
                                            ' whether that came from natives or from extract.
                                            rt.libraries(j).Native.Is = True
                                        Case "extract"
                                            GetExtract(json.k.Values(i).Arrays.Values(j).Objects.Values(k).Objects, rt.libraries(j).Native)
                                            rt.libraries(j).Native.Is = True
                                        Case "rules"
                                            rt.libraries(j).rules = Getrules(json.k.Values(i).Arrays.Values(j).Objects.Values(k).Arrays)
                                            ' has is set here rather than in Getrules, so it is
                                            ' True even when the rules array is empty.
                                            rt.libraries(j).rules.has = True
                                        Case "checksums"
                                            rt.libraries(j).checksums = json.k.Values(i).Arrays.Values(j).Objects.Values(k).Arrays.ToString()
                                        Case "clientreq"
                                            ' Only the words true and false, in any letter case,
                                            ' are accepted. Any other value is reported and
                                            ' clientreq keeps its default.
                                            If json.k.Values(i).Arrays.Values(j).Objects.Values(k).Strings.ToLower() = "true" Then
                                                rt.libraries(j).clientreq = True
                                            ElseIf json.k.Values(i).Arrays.Values(j).Objects.Values(k).Strings.ToLower() = "false" Then
                                                rt.libraries(j).clientreq = False
                                            Else
                                                MsgBox(LangStr(12) + json.k.Values(i).Arrays.Values(j).Objects.Values(k).Strings)
                                            End If
                                        Case Else
                                            MsgBox(LangStr(12) + json.k.Values(i).Arrays.Values(j).Objects.Strings(k))
                                    End Select
                                Next
                            End If
                        Next
                    End If

                Case "assets" : rt.Assets = json.k.Values(i).Strings
                Case "mainClass" : rt.mainClass = json.k.Values(i).Strings
                Case "inheritsFrom" : rt.inheritsFrom = json.k.Values(i).Strings
                Case "jar" : rt.jar = json.k.Values(i).Strings
            End Select
        Next
        rt.JSONPath = JsonPath

        ' The index path is relative to the current directory. NotExist stays only when that file
        ' is missing.
        If Not My.Computer.FileSystem.FileExists(".minecraft/assets/indexes/" + rt.Assets + ".json") Then
            rt.Virtual = BaseMain.Virtual.NotExist
        Else
            ' The Boolean result of ProcessResFile maps directly to Virtual True or False.
            Dim ProcessResult As Boolean = resources.ProcessResFile(rt.Assets, My.Computer.FileSystem.ReadAllText(".minecraft/assets/indexes/" + rt.Assets + ".json"), True)
            If ProcessResult = False Then
                rt.Virtual = BaseMain.Virtual.False
            ElseIf ProcessResult = True Then
                rt.Virtual = BaseMain.Virtual.True
            End If
        End If
        GetVersionIndex(rt)
        Return rt
    End Function

    ''' <summary>
    ''' Builds one mc_rule from the whole array, so each two-key entry overwrites the OS fields and
    ''' action left by earlier ones. For
    ''' [{"action":"allow"},{"action":"disallow","os":{"name":"osx"}}] the result is action False,
    ''' osname osx. A one-key allow entry changes nothing. For the second key, only its value being
    ''' an object is checked, not its name.
    ''' </summary>
    Private Function Getrules(ByVal RuleArr As JSON.JSONArray) As BaseMain.mc_rule
        Dim rt As New BaseMain.mc_rule
        ' Because action starts True, an empty array or one holding only lone allow entries
        ' returns an allowing rule.
        rt.action = True
        If RuleArr.Values.Length = 0 Then
            Return rt
        End If
        Dim j As Integer
        For j = 0 To RuleArr.Values.Length - 1
            Select Case RuleArr.Values(j).Type
                Case JSON.JSONTYPE.Object
                    Select Case RuleArr.Values(j).Objects.Strings.Length
                        Case 1
                            If RuleArr.Values(j).Objects.Strings(0) = "action" Then
                                Select Case RuleArr.Values(j).Objects.Values(0).Strings
                                    Case "allow"
                                    Case Else
                                        MsgBox(LangStr(13))
                                End Select
                            Else
                                MsgBox(LangStr(13))
                            End If
                        Case 2
                            ' An action value other than allow or disallow is skipped here without
                            ' a message.
                            If RuleArr.Values(j).Objects.Strings(0) = "action" Then
                                Select Case RuleArr.Values(j).Objects.Values(0).Strings
                                    Case "allow"
                                        If RuleArr.Values(j).Objects.Values(1).Type = JSON.JSONTYPE.Object Then
                                            GetOSInfo(rt, RuleArr.Values(j).Objects.Values(1).Objects)
                                            rt.action = True
                                        End If
                                    Case "disallow"
                                        If RuleArr.Values(j).Objects.Values(1).Type = JSON.JSONTYPE.Object Then
                                            GetOSInfo(rt, RuleArr.Values(j).Objects.Values(1).Objects)
                                            rt.action = False
                                        End If
                                End Select
                            Else
                                MsgBox(LangStr(13))
                            End If
                        Case Else : MsgBox(LangStr(13))
                    End Select
                Case Else : MsgBox(LangStr(13))
            End Select
        Next j
        Return rt
    End Function

    ''' <summary>
    ''' Fills osname and osver on the rule passed by reference. A non-string name or version stops
    ''' reading at that key, so later keys are not applied. Unknown keys are reported, but reading
    ''' continues.
    ''' </summary>
    Friend Sub GetOSInfo(ByRef rt As BaseMain.mc_rule, ByVal JsonObj As JSON.JSONObject)
        If JsonObj.Strings.Length = 0 Then
            MsgBox(LangStr(13))
            Exit Sub
        End If
        Dim i As Integer
        For i = 0 To JsonObj.Strings.Length - 1
            Select Case JsonObj.Strings(i)
                Case "name"
                    If JsonObj.Values(i).Type <> JSON.JSONTYPE.String Then
                        MsgBox(LangStr(13))
                        Exit Sub
                    End If
                    rt.osname = JsonObj.Values(i).Strings
                Case "version"
                    If JsonObj.Values(i).Type <> JSON.JSONTYPE.String Then
                        MsgBox(LangStr(13))
                        Exit Sub
                    End If
                    rt.osver = JsonObj.Values(i).Strings
                Case Else
                    MsgBox(LangStr(13))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' An empty natives object sets all three platforms to "no". Otherwise only the platforms
    ''' present are written, and the others keep their earlier values.
    ''' </summary>
    Private Sub GetNatives(ByVal NativeObj As JSON.JSONObject, ByRef Native As BaseMain.mc_Native)
        If NativeObj.Strings.Length = 0 Then
            Native.windows = "no"
            Native.osx = "no"
            Native.linux = "no"
            Exit Sub
        End If
        Dim i As Integer
        For i = 0 To UBound(NativeObj.Strings) Step +1
            Select Case NativeObj.Strings(i)
                Case "linux" : Native.linux = NativeObj.Values(i).Strings
                Case "windows" : Native.windows = NativeObj.Values(i).Strings
                Case "osx" : Native.osx = NativeObj.Values(i).Strings
                Case Else : MsgBox(LangStr(13))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Appends every string in the exclude array to Native.exclude, one slot at a time. Non-string
    ''' entries are skipped without a message.
    ''' </summary>
    Private Sub GetExtract(ByVal NativeObj As JSON.JSONObject, ByRef Native As BaseMain.mc_Native)
        Dim i, j As Integer
        For i = 0 To UBound(NativeObj.Strings) Step +1
            If NativeObj.Strings(i) = "exclude" Then
                ' An empty exclude array ends the whole sub, so any keys after it are not
                ' examined.
                If NativeObj.Values(i).Arrays.Values.Length = 0 Then
                    Exit Sub
                End If
                For j = 0 To UBound(NativeObj.Values(i).Arrays.Values) Step +1
                    Select Case NativeObj.Values(i).Arrays.Values(j).Type
                        Case JSON.JSONTYPE.String
                            If Native.exclude Is Nothing Then
                                ' ReDim to 0 creates the first slot. After that, ReDim to Length
                                ' adds one, e.g. Length 2 becomes indexes 0 to 2, and the new last
                                ' slot takes the string.
                                ReDim Preserve Native.exclude(0)
                            Else
                                ReDim Preserve Native.exclude(Native.exclude.Length)
                            End If
                            Native.exclude(UBound(Native.exclude)) = NativeObj.Values(i).Arrays.Values(j).Strings
                    End Select
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns a "group:artifact:version" name into a relative jar path. For example,
    ''' "org.lwjgl:lwjgl:2.9.0" gives org/lwjgl/lwjgl/2.9.0/lwjgl-2.9.0.jar. A name without a colon
    ''' makes UBound(s1) - 1 equal -1 and throws.
    ''' </summary>
    Friend Function GetPath(Path As String) As String
        Dim str As New Text.StringBuilder
        Dim s1() As String = Path.Split(":")
        Dim j, i As Integer
        ' Only the group part before the first colon has its dots turned into folders. Dots in
        ' later parts, such as 2.9.0, stay inside one folder name.
        Dim s2() As String = s1(0).Split(".")
        For i = 0 To UBound(s2) Step +1
            str.Append(s2(i)).Append("/")
        Next
        For j = 1 To UBound(s1) Step +1
            str.Append(s1(j)).Append("/")
        Next
        ' The file name always uses the last two parts, so a four-part name a.b:c:1.0:x gives
        ' a/b/c/1.0/x/1.0-x.jar.
        str.Append(s1(UBound(s1) - 1) + "-" + s1(UBound(s1)) + ".jar")
        Return str.ToString
    End Function
#End Region
#End Region
End Module
