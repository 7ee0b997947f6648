Imports System.Globalization
Public Class LanguageTests
    <Fact>
    Public Sub MainFormAndUserNameMessageFollowTheCulture()
        Kit.NewGame()
        Kit.Put(".minecraft/versions/a/a.json", "{}")
        ' lang_init is called after the culture change so that the strings and the main form's
        ' labels are reloaded for zh-CN.
        Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo("zh-CN")
        Try
            lang_init()
            Assert.Equal("zh-CN", lang)
            Dim Main As Frmmain = Kit.Main
            Assert.Equal("启动", Main.Button1.Text)
            Assert.Equal("下载完整版", Main.Label3.Text)
            Main.Scan_MC()
            Main.Show()
            ' With a version listed and the name empty, the click stops at the user-name check.
            Main.TextBox1.Text = ""
            Main.Button1.PerformClick()
            Assert.Equal({"请输入用户名！"}, Kit.Boxes)
        Finally
            ' Restored even when an assertion fails, so later tests keep the English strings.
            Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
            lang_init()
        End Try
        Assert.Equal("en-US", lang)
        Assert.Equal("Launch", Kit.Main.Button1.Text)
    End Sub
End Class
