Imports System.IO
Imports System.Runtime.InteropServices
Imports MCLauncherBNLite.BaseMain
Imports MCLauncherBNLite.language

Public Class Frmmain

    ''' <summary>
    ''' Clicking this label ends the whole application at once with the End statement, without
    ''' closing forms or saving the user name that Button1_Click stores.
    ''' </summary>
    Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label4.Click
        End
    End Sub

    ''' <summary>
    ''' The name saved on the last launch attempt is put back into TextBox1.
    ''' </summary>
    Private Sub Frmmain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        LabVer.Text = "MCLauncherBN Lite " & Application.ProductVersion
        TextBox1.Text = SaveInfo.UserName
        ' All of the text is selected, so typing replaces the saved name.
        TextBox1.SelectAll()

        Me.ShowInTaskbar = True

    End Sub

    ''' <summary>
    ''' Polls until UpdateInfo.Suc is nonzero; after that the timer is disabled, so the update
    ''' decision below runs only once.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If UpdateInfo.Suc = 0 Then
            Exit Sub
        End If


        Timer1.Enabled = False

        ' If CU is still alive, it is aborted before the update is acted on.
        If CU.IsAlive Then
            CU.Abort()
        End If

        If UpdateInfo.NeedUpdate = False Then
            Exit Sub
        End If

        ' Only the first UpdateInfo entry is used, and only when its VersionType is 128 or more.
        If UpdateInfo.UpdateInfo(0).VersionType >= 128 Then
            Select Case UpdateInfo.UpdateInfo(0).FileType

                Case FileType.Zip
                    ' The download queue holds the source URL followed by its target path.
                    Dim q As New Queue
                    q.Enqueue(UpdateInfo.UpdateInfo(0).FileUrl)
                    q.Enqueue(".minecraft/temp/MCBN/Update.zip")
                    Dim d As New FrmDownLoad(q, "libraries", Nothing)
                    d.Start()


                    ' d.Suc is read right after Start returns. The archive is extracted into
                    ' .minecraft/temp/MCBN/Update/, and the extracted launcher is started from
                    ' there.
                    If d.Suc Then
                        Dim cZip As New ClsZip
                        If cZip.Unzip(".minecraft/temp/MCBN/Update.zip",
                                    ".minecraft/temp/MCBN/Update/", ClsZip.Mode.Unzip) Then

                            Dim Updater As New Process
                            With Updater.StartInfo
                                .WorkingDirectory = My.Computer.FileSystem.CurrentDirectory
                                ' The started copy gets the argument "update". The current process
                                ' is then killed, so only that copy keeps running.
                                .Arguments = "update"
                                .FileName = "./.minecraft/temp/MCBN/Update/MCLauncherBNLite.exe"

                            End With


                            Updater.Start()
                            Process.GetCurrentProcess.Kill()

                        Else
                            ' Shown when extraction fails. The downloaded archive stays in the
                            ' temp folder.
                            MsgBox(LangStr(34))
                        End If


                    End If

                ' An executable update is downloaded straight to the same path the Zip case
                ' launches, so both cases start the same program.
                Case FileType.Exe

                    Dim q As New Queue
                    q.Enqueue(UpdateInfo.UpdateInfo(0).FileUrl)
                    q.Enqueue(".minecraft/temp/MCBN/Update/MCLauncherBNLite.exe")
                    Dim d As New FrmDownLoad(q, "libraries", Nothing)

                    d.Start()

                    If d.Suc Then

                        Dim Updater As New Process
                        With Updater.StartInfo
                            .WorkingDirectory = My.Computer.FileSystem.CurrentDirectory
                            .Arguments = "update"
                            .FileName = "./.minecraft/temp/MCBN/Update/MCLauncherBNLite.exe"

                        End With


                        Updater.Start()
                        Process.GetCurrentProcess.Kill()

                    End If
                Case FileType.htm

                    ' Only a web page is opened, not another program or file.
                    Dim Page As Uri = Nothing
                    If Uri.TryCreate(UpdateInfo.UpdateInfo(0).FileUrl, UriKind.Absolute, Page) AndAlso (Page.Scheme = Uri.UriSchemeHttp OrElse Page.Scheme = Uri.UriSchemeHttps) Then
                        Process.Start(Page.AbsoluteUri)
                    End If

            End Select

        End If


    End Sub

    ''' <summary>
    ''' Launches the selected version. Every exit after the form is disabled goes through EndLaunch,
    ''' so the button text and the enabled state are always restored.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim Mc_Args As String
        Dim Mc_Path As String

        If ComBoBox.Items.Count = 0 Then
            MsgBox(LangStr(26))
            Exit Sub
        End If

        ' Free physical memory in MB, less 10. For example, 4096 MB free gives 4086.
        Dim _size As Long = CLng(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024 - 10)


        ' Without 64-bit Java the amount is capped at 1280 MB. With 3000 MB free, the user is
        ' offered the Java download page and 1280 is used.
        If Java.HasX64 = False Then
            If _size > 1280 Then
                If MsgBox(LangStr(32), vbYesNo, vbNullString) = vbYes Then
                    Process.Start("http://www.java.com/zh_CN/download/manual.jsp")
                End If


                _size = 1280
            End If
        End If

        ' Memory is cleared before the user name is checked, so this happens even when the launch
        ' stops at the next step.
        Memory.ClearMemory()

        If TextBox1.Text = "" Then
            MsgBox(LangStr(29))
            Exit Sub
        End If
        Button1.Text = LangStr(35)
        Me.Enabled = False


        ' Path and Args are kept aside because json_analyse replaces the whole entry. They are
        ' written back after the analysis, which keeps the MCBN.ini args read by Scan_MC.
        Mc_Path = MC_Info(ComBoBox.SelectedIndex).Path
        Mc_Args = MC_Info(ComBoBox.SelectedIndex).Args
        Try


            ' Each version's JSON is parsed only on its first launch. The parsed entry replaces
            ' the Notanalyse one, so later clicks skip the parse.
            If MC_Info(ComBoBox.SelectedIndex).Info = MC_info_.Notanalyse Then
                MC_Info(ComBoBox.SelectedIndex) =
                    json_analyse(
                        My.Computer.FileSystem.ReadAllText(MC_Info(ComBoBox.SelectedIndex).JSONPath),
                        MC_Info(ComBoBox.SelectedIndex).JSONPath)
            End If
        Catch ex As Exception
            MsgBox(LangStr(30))


            ' A read or parse failure skips straight to the cleanup at EndLaunch.
            GoTo EndLaunch
        End Try

        ' Versions of type old or err need no natives or library downloads. A false result from
        ' either Downlibraries call aborts the launch.
        If MC_Info(ComBoBox.SelectedIndex).Info <> MC_info_.old AndAlso MC_Info(ComBoBox.SelectedIndex).Info <> MC_info_.err Then
            UnzipNatives(MC_Info(ComBoBox.SelectedIndex))
            If Downlibraries(ComBoBox.SelectedIndex, True, ComBoBox.SelectedItem, False, Nothing) = False Then
                GoTo EndLaunch
            End If


            If Downlibraries(MC_Info(ComBoBox.SelectedIndex), False, ComBoBox.SelectedItem, False, Nothing, True) =
               False Then

                GoTo EndLaunch
            End If


        End If




        If MC_Info(ComBoBox.SelectedIndex).Info <> MC_info_.old AndAlso MC_Info(ComBoBox.SelectedIndex).Info <> MC_info_.err Then
            ' The asset index named by the version's Assets field is fetched only when missing. An
            ' aborted download ends the launch, and the window is closed either way.
            If My.Computer.FileSystem.FileExists(".minecraft/assets/indexes/" +
                                                 MC_Info(ComBoBox.SelectedIndex).Assets + ".json") = False _
                Then
                Dim q As New Queue
                q.Enqueue("http://s3.amazonaws.com/Minecraft.Download/indexes/" &
                          MC_Info(ComBoBox.SelectedIndex).Assets & ".json")
                q.Enqueue(".minecraft/assets/indexes/" &
                          MC_Info(ComBoBox.SelectedIndex).Assets & ".json")
                Dim d As New FrmDownLoad(q, "MineCraft", Nothing)

                d.Start()

                If d.IsAbort Then
                    d.Close()
                    GoTo EndLaunch
                Else
                    d.Close()
                End If
            End If


            ' ProcessResFile runs only while Virtual is NotExist. Its Boolean result is stored as
            ' Virtual.True or Virtual.False, so later launches of the same scanned entry skip it.
            If MC_Info(ComBoBox.SelectedIndex).Virtual = Virtual.NotExist Then
                My.Application.DoEvents()
                Dim z As Boolean = ProcessResFile(MC_Info(ComBoBox.SelectedIndex).Assets,
                                                  My.Computer.FileSystem.ReadAllText(
                                                      ".minecraft/assets/indexes/" &
                                                      MC_Info(ComBoBox.SelectedIndex).Assets & ".json"), True)
                If z = False Then
                    MC_Info(ComBoBox.SelectedIndex).Virtual = Virtual.[False]
                ElseIf z = True Then
                    MC_Info(ComBoBox.SelectedIndex).Virtual = Virtual.[True]
                End If
            End If
        End If


        MC_Info(ComBoBox.SelectedIndex).Path = Mc_Path
        MC_Info(ComBoBox.SelectedIndex).Args = Mc_Args


        ' An empty Java path starts DownJava, and the value "BadFile" offers the manual Java
        ' download page. Only a usable path reaches the launchers.
        MC_Info(ComBoBox.SelectedIndex).Java = Java.DefaultJavaw


        If MC_Info(ComBoBox.SelectedIndex).Java = "" Then
            DownJava()

        ElseIf MC_Info(ComBoBox.SelectedIndex).Java = "BadFile" Then

            If MsgBox(LangStr(31), vbInformation Or vbYesNo) = vbYes Then
                Process.Start("http://www.java.com/zh_CN/download/manual.jsp")
            End If

        Else

            ' The launcher is chosen by the entry's Info kind. Each gets the index, the memory
            ' size in MB and the user name.
            Select Case MC_Info(ComBoBox.SelectedIndex).Info
                Case MC_info_.old

                    Old.Launcher(ComBoBox.SelectedIndex, _size, TextBox1.Text, "no", False)


                Case MC_info_.err


                    MsgBox(LangStr(32))

                Case MC_info_.Legacy


                    Legacy.Launcher(ComBoBox.SelectedIndex, _size, TextBox1.Text, ComBoBox.SelectedItem, "no", False)

                Case MC_info_.V16

                    Launcher.Launcher(ComBoBox.SelectedIndex, _size, TextBox1.Text, ComBoBox.SelectedItem, "no", "", "")


            End Select
        End If


' Also reached on failure, so the typed name is saved even when no game started.
EndLaunch:
        Button1.Text = LangStr(27)
        Me.Enabled = True
        SaveInfo.UserName = TextBox1.Text
    End Sub


    ''' <summary>
    ''' Rebuilds ComBoBox and MC_Info together. The index returned by Items.Add is used as the
    ''' MC_Info index, which holds because both lists are cleared and appended in the same order.
    ''' </summary>
    Friend Sub Scan_MC()

        ComBoBox.Items.Clear()

        MC_Info.Clear()

        If My.Computer.FileSystem.DirectoryExists(".minecraft/") = False Then
            My.Computer.FileSystem.CreateDirectory(".minecraft/")

        End If


        Dim Ite As Long

        ' A jar directly under .minecraft/bin gives an entry of type old with an empty Path.
        If My.Computer.FileSystem.FileExists(".minecraft/bin/minecraft.jar") Then
            '<= Ver 1.5
            Ite = ComBoBox.Items.Add(LangStr(25) & "(.minecraft\bin)")
            MC_Info.Add(New _MC_info)
            MC_Info(Ite).Info = MC_info_.old
            MC_Info(Ite).Path = ""
        End If


        ' Without a versions folder, the scan stops here. No launcher_profiles.json is created and
        ' nothing is selected.
        If My.Computer.FileSystem.DirectoryExists(".minecraft/versions/") = False Then
            MsgBox(LangStr(26))

            Exit Sub
        End If

        ' Each version folder can add up to two entries: one old entry for a nested folder with a
        ' bin jar, and one for a JSON file named after the folder.
        For Each Dir As String In My.Computer.FileSystem.GetDirectories(".minecraft/versions/", FileIO.SearchOption.SearchTopLevelOnly)
            ' Ver > 1.5

            For Each Dir_String In My.Computer.FileSystem.GetDirectories(Dir)
                ' The name test is case-insensitive. Only the first matching subfolder with a bin
                ' jar is used, because Exit For stops the inner loop.
                If InStr(Dir_String, ".minecraft", CompareMethod.Text) > 0 Then
                    If _
                        My.Computer.FileSystem.FileExists(
                            Dir_String & "/bin/minecraft.jar") Then
                        Ite =
                            ComBoBox.Items.Add(LangStr(25) &
                                             My.Computer.FileSystem.GetDirectoryInfo(Dir).Name)
                        MC_Info.Add(New _MC_info)
                        MC_Info(Ite).Info = MC_info_.old
                        MC_Info(Ite).Path = IIfPath(Dir_String.Replace(mypath, ""))
                        MC_Info(Ite).Name = "old"
                        Exit For
                    End If
                End If
            Next

            Dim JsonPath As String

            ' The JSON must share the folder's name. For example, versions/1.7.2 needs 1.7.2.json
            ' inside it.
            JsonPath = IIfPath(Dir) & My.Computer.FileSystem.GetDirectoryInfo(Dir).Name & ".json"

            If My.Computer.FileSystem.FileExists(JsonPath) Then
                Ite = ComBoBox.Items.Add(My.Computer.FileSystem.GetDirectoryInfo(Dir).Name)
                MC_Info.Add(New _MC_info)
                MC_Info(Ite).JSONPath = JsonPath
                MC_Info(Ite).Info = MC_info_.Notanalyse
                MC_Info(Ite).Name = My.Computer.FileSystem.GetDirectoryInfo(Dir).Name
                MC_Info(Ite).Args = ""
                ' Extra arguments come from an MCBN.ini beside the JSON. Otherwise Args stays
                ' empty.
                If My.Computer.FileSystem.FileExists(My.Computer.FileSystem.GetFileInfo(JsonPath).DirectoryName &
                                                     "/MCBN.ini") Then
                    MC_Info(Ite).Args = GetArgs(
                        My.Computer.FileSystem.ReadAllText(My.Computer.FileSystem.GetFileInfo(JsonPath).DirectoryName _
                                                           & "/MCBN.ini"))
                End If

            End If
        Next

        ' When missing, a default profiles file is written through file number 5. Write errors are
        ' only shown as a message.
        If My.Computer.FileSystem.FileExists(".minecraft/launcher_profiles.json") = False Then

            Try

                FileOpen(5, ".minecraft/launcher_profiles.json", OpenMode.Output)

                Dim pstr As String _
                    = "{" & _
                      vbTab & """selectedProfile"": ""(Default)""," & _
                      vbTab & """profiles"": {" & _
                      vbTab & vbTab & "}," & _
                      vbTab & vbTab & """clientToken"": ""00000000-0000-0000-0000-000000000000""" & _
                      "}"
                Print(5, pstr)

                FileClose(5)


            Catch ex As Exception

                MsgBox(ex.Message)

            End Try

        End If


        ' The first entry is selected when the list is not empty.
        If ComBoBox.Items.Count > 0 Then
            ComBoBox.SelectedIndex = 0
        Else
            MsgBox(LangStr(26))

        End If

    End Sub


    ''' <summary>
    ''' Returns the text after "args:" on the first non-comment line whose part before the first
    ''' colon is exactly "args". Returns "" when no such line exists.
    ''' </summary>
    Private Function GetArgs(ByVal Str As String) As String
        ' Splitting on both CR and LF leaves empty items between CRLF pairs. Their first part is
        ' "", so they never match "args".
        Dim st() = Str.Split(Chr(13), Chr(10))

        Dim item As String

        For Each item In st

            item = item.Replace(Chr(13), "").Replace(Chr(10), "")

            If Mid(item, 1, 1) = "#" Then Continue For

            Dim Part() = item.Split(":")

            Dim Cata = Part(0)

            If Cata = "args" Then
                ' Drops the five characters "args:". For example, "args:-Xmx2G" returns "-Xmx2G".
                Return Strings.Right(item, Len(item) - 5)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Asks the update server for the latest build and applies it. The request is one length byte
    ''' followed by the UTF-8 request text.
    ''' </summary>
    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label3.Click

        Dim Socket As New System.Net.Sockets.TcpClient
        Dim b As Byte()
        ' An unreachable server or a read that times out shows its error.
        Try
            Socket.Connect(UpdateURL, 8)

            b = UTF8.GetBytes("US:MCBN:3.0:zh-CN")
            Socket.GetStream.WriteTimeout = TimeOut
            Socket.GetStream.WriteByte(b.Length)
            Socket.GetStream.Write(b, 0, b.Length)

            Socket.GetStream.ReadTimeout = TimeOut
            Dim Count As Long = 0
            Dim Read_Int As Long

            Do

                Read_Int = Socket.GetStream.ReadByte()

                ' A zero as the first reply byte means there is nothing to do, and the method
                ' returns quietly.
                If Count = 0 AndAlso Read_Int = 0 Then
                    Socket.Client.Disconnect(True)
                    Socket.Close()
                    Exit Sub
                ElseIf Read_Int < 0 Then
                    Exit Do
                End If
                ' Resizing to Count+1 on each byte drops the request bytes stored in b, so b ends
                ' holding only the reply. End of stream (-1) ends the loop.
                ReDim Preserve b(Count)
                b(Count) = Read_Int
                Count += 1
            Loop
        Catch ex As Exception
            MsgBox(ex.Message)
            Socket.Close()
            Exit Sub
        End Try
        Socket.Close()

        Dim jsonstr As String = UTF8.GetString(b).Replace(Chr(13), "")

        ' Only the first reply line is used. Field 4 is converted to FileType, and field 5 begins
        ' the URL.
        Dim Part() = jsonstr.Split(Chr(10))(0).Split(":")


        Dim NewFileType As FileType = Part(4)

        Dim NewUrl As String = Part(5)
        Dim PartIndex As Long = 6
        Do Until Part.Length = PartIndex
            NewUrl += ":" & Part(PartIndex)
            PartIndex += 1
        Loop

        Select Case NewFileType

            Case FileType.Zip

                Dim q As New Queue
                q.Enqueue(NewUrl)
                q.Enqueue(".minecraft/temp/MCBN/Update.zip")
                Dim d As New FrmDownLoad(q, "libraries", Nothing)
                d.Start()


                ' Here the archive is extracted into the working folder itself. MCLauncherBN.exe
                ' is then started with "updatesuc", and this process is killed.
                If d.Suc Then
                    Dim cZip As New ClsZip
                    If cZip.Unzip(".minecraft/temp/MCBN/Update.zip",
                                "./", ClsZip.Mode.Unzip) Then

                        Dim Updater As New Process
                        With Updater.StartInfo
                            .WorkingDirectory = My.Computer.FileSystem.CurrentDirectory
                            .Arguments = "updatesuc"
                            .FileName = "./MCLauncherBN.exe"

                        End With


                        Updater.Start()
                        Process.GetCurrentProcess.Kill()

                    Else
                        MsgBox(LangStr(34))
                    End If


                End If
            Case FileType.Exe

                Dim q As New Queue
                q.Enqueue(NewUrl)
                ' An executable update is written directly over ./MCLauncherBN.exe before that
                ' file is started.
                q.Enqueue("./MCLauncherBN.exe")
                Dim d As New FrmDownLoad(q, "libraries", Nothing)
                d.Start()

                If d.Suc Then
                    Dim Updater As New Process
                    With Updater.StartInfo
                        .WorkingDirectory = My.Computer.FileSystem.CurrentDirectory
                        .Arguments = "updatesuc"
                        .FileName = "./MCLauncherBN.exe"

                    End With
                    Updater.Start()
                    Process.GetCurrentProcess.Kill()

                End If
            Case FileType.htm

                ' Only a web page is opened, not another program or file.
                Dim Page As Uri = Nothing
                If Uri.TryCreate(NewUrl, UriKind.Absolute, Page) AndAlso (Page.Scheme = Uri.UriSchemeHttp OrElse Page.Scheme = Uri.UriSchemeHttps) Then
                    Process.Start(Page.AbsoluteUri)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Widens the drop-down list to the widest item text in the combo box's font. It is never
    ''' narrower than the control itself.
    ''' </summary>
    Private Sub ComBoBox_DropDown(sender As ComboBox, e As EventArgs) Handles ComBoBox.DropDown
        If sender.Items Is Nothing Then Exit Sub

        ' Here we get maximum width and then resize the dropdown list.
        Dim iWidth As Long = sender.Width
        For Each item In sender.Items
            Dim s As String = item
            If s Is Nothing Then Continue For

            ' A Graphics object is created and disposed for each measured item.
            Dim grph As Graphics = sender.CreateGraphics
            Dim wdth As Long = grph.MeasureString(s, sender.Font).Width
            grph.Dispose()
            If wdth > iWidth Then iWidth = wdth
        Next
        sender.DropDownWidth = iWidth

    End Sub

    ''' <summary>
    ''' The tooltip shows the full selected text, so names wider than the box can still be read.
    ''' </summary>
    Private Sub ComBoBox_SelectedValueChanged(sender As ComboBox, e As EventArgs) Handles ComBoBox.SelectedValueChanged
        ToolTip1.SetToolTip(sender, sender.Text)
    End Sub

End Class
