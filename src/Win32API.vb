Imports System.Runtime.InteropServices

Public Class Win32API
    ''' <summary>
    ''' FindWindowA compares ANSI strings; a Nothing class name matches windows of any class by
    ''' caption alone, and 0 means none was found.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindowA", CharSet:=CharSet.Ansi)>
    Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetActiveWindow(ByVal hwnd As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function BringWindowToTop(ByVal hwnd As Integer) As Integer
    End Function
End Class
