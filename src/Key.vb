''' <summary>
''' Compares the running assembly's public key token, written as two lowercase hex digits per byte,
''' with a fixed constant; on a mismatch it shows a bilingual message and ends the process.
''' </summary>
Module Key
    Friend Const KeyMain As String = "7dfc549dd9abeee0"
    Friend Const langhard As String = "程序被污染！请重新下载！！请立即检查病毒！！！程序将立即退出！" & vbCrLf & "Program be change!Pleas redownload!!please check virus!!!program will be end!"

    Friend Sub Check()
        Dim ms As New System.Text.StringBuilder
        Dim keyv() As Byte = System.Reflection.Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken()
        For i As Integer = 0 To UBound(keyv)
            ms.Append(keyv(i).ToString("x2"))
        Next
        If ms.ToString <> KeyMain Then
            MsgBox(langhard)
            End
        End If
    End Sub
End Module
