' Trims the current process's working set by calling the Win32 SetProcessWorkingSetSize with both
' sizes -1, which asks Windows to remove as many pages as possible.
Imports System.Diagnostics

Module Memory
    Declare Auto Function SetProcessWorkingSetSize Lib "kernel32.dll" Alias "SetProcessWorkingSetSize" (ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As IntPtr, ByVal dwMaximumWorkingSetSize As IntPtr) As IntPtr

    Friend Sub ClearMemory()
        SetProcessWorkingSetSize(Process.GetCurrentProcess.Handle, GetIntPtrFromInt(-1), GetIntPtrFromInt(-1))
    End Sub


    Private Function GetIntPtrFromInt(ByVal i As Integer) As IntPtr
        Return New IntPtr(i)
    End Function
End Module
