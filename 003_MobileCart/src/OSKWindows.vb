Option Strict On

Imports System.Runtime.InteropServices
Imports RenleTro.Logger

''' <summary>
''' Abstract class with interface for on-screen keyboard classes
''' </summary>
Public MustInherit Class OnScreenKeyboardBase

    ''' <summary>
    ''' Open the on-screen keyboard if it isn't already open, to the extent possible.
    ''' </summary>
    Public MustOverride Sub Open()

    ''' <summary>
    ''' Close the on-screen keyboard if it is open, to the extent possible.
    ''' </summary>
    Public MustOverride Sub Close()

End Class

''' <summary>
''' Windows XP embedded version of the on-screen keyboard.
''' </summary>
Public Class OSKWindows
    Inherits OnScreenKeyboardBase

#Region "DLL Imports"

    <DllImport("user32.dll", EntryPoint:="FindWindow")> _
    Private Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowWindow")> _
    Private Shared Function ShowWindow(ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer
    End Function

    ''' Copied from user32.h (via pinvoke.net - the ShowWindow docs there are terrible)
    Private Enum SW As Integer
        ''' <summary>
        ''' Win32 ShowWindow command values; names that share a number are aliases. Open and
        ''' Close pass RESTORE and HIDE.
        ''' </summary>
        HIDE = 0
        SHOWNORMAL = 1
        NORMAL = 1
        SHOWMINIMIZED = 2
        SHOWMAXIMIZED = 3
        MAXIMIZE = 3
        SHOWNOACTIVATE = 4
        SHOW = 5
        MINIMIZE = 6
        SHOWMINNOACTIVE = 7
        SHOWNA = 8
        RESTORE = 9
        SHOWDEFAULT = 10
        FORCEMINIMIZE = 11
        MAX = 11
    End Enum

#End Region

    ' Constants

    Private Const OSKTitle As String = "On-Screen Keyboard"

    ' Implementation

    ''' <summary>
    ''' Open the on-screen keyboard if it isn't already open, to the extent possible.
    ''' </summary>
    ''' <remarks>
    ''' If the OSK is open, its window is brought to the foreground; otherwise a new instance is launched.
    ''' </remarks>
    Public Overrides Sub Open()
        ' A Nothing class name matches any window class, so the lookup depends only on the
        ' exact title text.
        Dim hwnd As Integer = FindWindow(Nothing, OSKTitle)
        If hwnd <> 0 Then
            ' Restore also redisplays a window hidden by Close, so a hidden keyboard is reused
            ' rather than a second one started.
            ShowWindow(hwnd, SW.RESTORE)
        Else
            ' The path is rooted on the current drive, and Shell returns without waiting for
            ' the new process.
            Shell("\Windows\osk.exe", AppWinStyle.NormalFocus)
        End If
    End Sub

    ''' <summary>
    ''' Close the on-screen keyboard if it is open, to the extent possible.
    ''' </summary>
    ''' <remarks>
    ''' This hides the window. The only way to close it really, short of ending the process.
    ''' </remarks>
    Public Overrides Sub Close()
        Dim hwnd As Integer = FindWindow(Nothing, OSKTitle)
        ' Hiding leaves the process running, which is what lets Open find it again by title.
        If hwnd <> 0 Then ShowWindow(hwnd, SW.HIDE)
    End Sub

End Class
