' Collects error text together with Minecraft and Forge log files, offers to send the report to a
' server over TCP, and then shows the gathered text in a copyable text box. All of this runs
' inside the constructor. The form closes early if there is nothing to report or the error is a
' pixel-format message. A server reply of 0x06, 0x07 or 0x08, or a failed connect, ends the
' constructor without the text view.
Option Compare Text
Option Explicit On
Option Strict On
Imports System.Net.Sockets
Imports System.IO
Imports System.Text

Public Class Diagnosis
    ''' <summary>
    ''' These fields keep the constructor arguments, but the constructor works on its ErrInfo
    ''' parameter, so appended log text never reaches the Errinfo field.
    ''' </summary>
    Dim JSONStr As String, Errinfo As String
    Sub New(ByVal JSONStr As String, ByVal ErrInfo As String)

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Me.JSONStr = JSONStr
        Me.Errinfo = ErrInfo


        ' Runs after InitializeComponent because it writes captions onto the designer-created
        ' buttons.
        Init_lang()

        Dim fStr As String = ""
        Try
            '读取forge日志文件
            If My.Computer.FileSystem.DirectoryExists("./.minecraft" + LauncherPath + "crash-reports/") Then
                ' Each pass replaces fStr, so only the text of the last file GetFiles returns is
                ' kept.
                For Each fileN As String In My.Computer.FileSystem.GetFiles("./.minecraft" + LauncherPath + "crash-reports/")
                    fStr = My.Computer.FileSystem.ReadAllText(fileN, Encoding.Default)
                Next
            End If
            If My.Computer.FileSystem.FileExists(".minecraft/ForgeModLoader-client-0.log") Then
                ' This assigns rather than appends, so when this log exists any crash report text
                ' read above is dropped.
                fStr = My.Computer.FileSystem.ReadAllText(".minecraft/ForgeModLoader-client-0.log", Encoding.Default)
            End If
            If My.Computer.FileSystem.FileExists(".minecraft/logs/latest.log") Then
                fStr = fStr + My.Computer.FileSystem.ReadAllText(".minecraft/logs/latest.log", Encoding.Default)
            End If
            If My.Computer.FileSystem.FileExists(".minecraft/logs/fml-client-latest.log") Then
                fStr = fStr + My.Computer.FileSystem.ReadAllText(".minecraft/logs/fml-client-latest.log", Encoding.Default)
            End If
        Catch ex As Exception
            ' A failure in any read replaces everything gathered so far, including text from
            ' earlier successful reads.
            fStr = "Can't Open Forge Log"
        End Try

        ErrInfo += fStr

        ' If the text is still empty after adding the logs, the form closes and the constructor
        ' returns before ShowDialog.
        If ErrInfo = "" Then
            MsgBox(language.LangStr(3))
            Me.Close()
            Return
        End If

        If InStr(ErrInfo, "Pixel format not accelerated", CompareMethod.Text) > 0 Then
            MsgBox(language.LangStr(4))
            Me.Close()
            Return
        End If


        ' Only a Yes answer attempts to send; No goes straight to the text view.
        If MsgBox(language.LangStr(5), MsgBoxStyle.YesNo Or MsgBoxStyle.Information) = MsgBoxResult.Yes Then
            '尝试发送日志
            Me.Show()
            Me.ListBox1.Visible = True
            ' The form is disabled because DoEvents below pumps messages while the socket work
            ' runs.
            ' It is enabled again before each Close below: under Mono a disabled form ignores Close.
            Me.Enabled = False
            ListBox1.Items.Add(language.LangStr(17))
            Dim Tc As New TcpClient
            Tc.ReceiveTimeout = TimeOut
            Tc.SendTimeout = TimeOut
            Try
                ' Timeouts are set before connecting so they cover every later read and write on
                ' this stream.
                Tc.Connect(UpdateURL, 8)
                Application.DoEvents()
            Catch ex As Exception
                MsgBox(ex.Message)
                Me.Enabled = True
                Me.Close()
                Return
            End Try
            Try
                ListBox1.Items.Add(language.LangStr(18))
                ' Framing: a zero byte, then the UTF-8 payload "MCD:MCBN:version:lang:error text",
                ' two line feeds and the JSON, then a closing zero byte. The server answers with
                ' one code byte.
                Tc.GetStream.WriteByte(0)
                Application.DoEvents()

                Dim SendB() As Byte = UTF8.GetBytes("MCD:MCBN:" + My.Application.Info.Version.ToString + ":" + language.lang + ":" + ErrInfo + vbLf + vbLf + JSONStr)
                Tc.GetStream.Write(SendB, 0, SendB.Length)
                Application.DoEvents()
                Tc.GetStream.WriteByte(0)
                Application.DoEvents()
                ' ReadByte gives -1 at end of stream, which lands in Case Else and shows as Debug
                ' Code -1.
                Dim dataI As Integer = Tc.GetStream.ReadByte
                Select Case dataI
                    Case &H6
                        Dim buildStr As New MemoryStream
                        ' Reads byte by byte until a zero terminator or end of stream, so a reply
                        ' without a terminator still ends.
                        While True
                            dataI = Tc.GetStream.ReadByte
                            Application.DoEvents()
                            If dataI = 0 Or dataI = -1 Then
                                Exit While
                            End If
                            buildStr.WriteByte(CByte(dataI))
                        End While
                        MsgBox(UTF8.GetString(buildStr.ToArray))
                        Me.Enabled = True
                        Me.Close()
                        Exit Sub
                    Case &H7
                        Try
                            dataI = Tc.GetStream.ReadByte
                            Application.DoEvents()
                            ' The length byte is the upper bound plus one, so a byte of 20 gives
                            ' an array of 20 elements and ReadBytes(20). ReadBytes returns a new
                            ' array, which may be shorter if the stream ends early.
                            Dim buildStr(dataI - &H1) As Byte
                            buildStr = New BinaryReader(Tc.GetStream).ReadBytes(buildStr.Length)
                            Application.DoEvents()
                            Dim linkStr As String = UTF8.GetString(buildStr)
                            Dim linkUri As Uri = Nothing
                            If MsgBox(linkStr, vbYesNo Or vbInformation) = MsgBoxResult.Yes Then
                                ' The link opens only if it parses as an absolute http or https
                                ' URI and the user answered Yes.
                                If Uri.TryCreate(linkStr, UriKind.Absolute, linkUri) AndAlso
                                    (linkUri.Scheme = Uri.UriSchemeHttp OrElse linkUri.Scheme = Uri.UriSchemeHttps) Then
                                    Process.Start(linkUri.AbsoluteUri)
                                End If
                            End If
                            Me.Enabled = True
                            Me.Close()
                        Catch ex As Exception
                            MsgBox(ex.Message)
                            Me.Enabled = True
                            Me.Close()
                        End Try
                        Exit Sub
                    ' Same length-prefixed framing as 0x07, but the text is only shown.
                    Case &H8
                        Try
                            dataI = Tc.GetStream.ReadByte
                            Application.DoEvents()
                            Dim buildStr(dataI - &H1) As Byte
                            buildStr = New BinaryReader(Tc.GetStream).ReadBytes(buildStr.Length)
                            Application.DoEvents()
                            MsgBox(UTF8.GetString(buildStr))
                            Me.Enabled = True
                            Me.Close()
                        Catch ex As Exception
                            MsgBox(ex.Message)
                            Me.Enabled = True
                            Me.Close()
                        End Try
                        Exit Sub
                    Case Else
                        ' An unknown code falls through to the text view, so the user can still
                        ' copy the log.
                        MsgBox(language.LangStr(6) + vbCrLf + "Debug Code:" + CStr(dataI))
                End Select
            Catch ex As Exception
                ' An error after connecting also falls through to the text view.
                MsgBox(ex.Message)
            End Try
            ' ShowDialog below takes an enabled form that is not shown. Under Mono it also disables
            ' every form that still has a window, so this one gives up its window too.
            Me.Enabled = True
            Me.Hide()
            Me.DestroyHandle()

        End If

        '保存日志
        TextBox1.Text = ErrInfo
        ListBox1.Visible = False

        TextBox1.Visible = True
        Button3.Visible = True
        ' Moved, resized and anchored bottom-right so the button stays in that corner when the
        ' text view is resized.
        Button1.Location = New System.Drawing.Point(528, 341)
        Button1.Size = New Size(75, 23)
        Button1.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' ShowDialog blocks, so New returns only after the user closes this dialog.
        Me.ShowDialog()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
    Private Sub Init_lang()
        Button1.Text = language.LangStr(19)
        Button3.Text = language.LangStr(20)
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Copies whatever the text box holds when clicked; it starts out as the collected error
        ' and log text.
        Clipboard.SetText(TextBox1.Text)
    End Sub
End Class
