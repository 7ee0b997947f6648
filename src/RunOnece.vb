' Keeps a single copy of the program running. RunningInstance looks for another process with the
' same name whose main module path equals this assembly's location. CheckOnece kills that copy if
' it is not responding; otherwise it brings up that copy's window and ends the current process.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Module RunOnece
    Private Declare Function ShowWindow Lib "User32.dll" Alias "ShowWindow" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean

    '检测程序是否已在运行
    Friend Function RunningInstance() As Process
        Dim Current As Process = System.Diagnostics.Process.GetCurrentProcess
        Dim Processes() As Process = System.Diagnostics.Process.GetProcessesByName(Current.ProcessName)

        Dim Process As Process
        For Each Process In Processes
            If Process.Id <> Current.Id Then
                ' Forward slashes become backslashes so that the assembly location compares in the
                ' same form as the module file name.
                If System.Reflection.Assembly.GetExecutingAssembly.Location.Replace("/", "\") = Process.MainModule.FileName Then
                    Return Process
                End If
            End If
        Next

        Return Nothing
    End Function

    '保证程序只运行一份实例
    Friend Sub CheckOnece()
        Dim Other As Process = RunningInstance()
        If Other IsNot Nothing Then
            If Not Other.Responding Then
                Other.Kill()
            Else
                ShowWindow(Other.MainWindowHandle, 6)
                ShowWindow(Other.MainWindowHandle, 10)
                Process.GetCurrentProcess.Kill()
            End If
        End If
    End Sub
End Module
