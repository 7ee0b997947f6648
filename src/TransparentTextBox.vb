' A text box that paints its own text over a transparent background while idle. While the mouse
' moves over it or a key is pressed, it hands painting back to the native control, so the caret
' and selection show during editing. When the mouse leaves, it resumes custom painting.
' Reassigning Font together with Invalidate makes each switch redraw.
Imports System.Windows.Forms
Imports System.Drawing
Public Class TransparentTextBox
    Inherits System.Windows.Forms.TextBox
    Public Sub New()
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)  '透明背景
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)          '禁止擦除背景
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)         '双缓冲
        BackColor = Color.Transparent
    End Sub
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        ' Native painting while the user interacts, so the caret and selection appear.
        SetStyle(ControlStyles.UserPaint, False)
        MyBase.Font = Font
        Invalidate()
        MyBase.OnMouseMove(e)
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        SetStyle(ControlStyles.UserPaint, True)
        MyBase.Font = Font                                     '字体失效重绘
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim MyStr As New StringFormat(StringFormatFlags.LineLimit)
        Dim MyBrush As New SolidBrush(Me.ForeColor)
        ' When no password character is set, the real text is drawn; otherwise a masking string of
        ' the same length is drawn.
        If PasswordChar = Nothing Then
            e.Graphics.DrawString(Me.Text, Me.Font, MyBrush, New Rectangle(New Point(-1, 1), Me.Size), MyStr)
        Else
            e.Graphics.DrawString(New String(PasswordChar, Me.Text.Length), Me.Font, MyBrush, New Rectangle(New Point(-1, 1), Me.Size), MyStr)
        End If
        MyBrush.Dispose()
        MyStr.Dispose()
        MyBase.OnPaint(e)
    End Sub
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        ' Typing also switches to native painting, so keyboard focus without mouse movement still
        ' shows edits.
        SetStyle(ControlStyles.UserPaint, False)
        MyBase.Font = Font
        Invalidate()
        MyBase.OnKeyPress(e)
    End Sub

End Class
