' Declares Win32 entry points and two enumeration callbacks that pick out top-level windows
' belonging to the same process as a given window, then either bring each one forward or post
' WM_CLOSE to it. The handle to compare against reaches the callbacks through lParam.
' CheckOpenScan uses the shared handle in g_frmCurrentScan as a gate: zero lets the caller
' proceed, otherwise it raises that window and runs EnumWindows with the caller's handle so
' EnumWindowsProc focuses the matching windows.
Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Module [Global]
    <DllImport("user32", EntryPoint:="EnumWindows", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function EnumWindows(ByVal lpEnumFunc As lpEnumWindowProc, ByVal lParam As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Binds the same EnumWindows entry point under a second name; which callback is passed decides
    ''' whether windows are focused or closed.
    ''' </summary>
    <DllImport("user32", EntryPoint:="EnumWindows", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function EnumWindowsClose(ByVal lpEnumFunc As lpEnumWindowProc, ByVal lParam As Integer) As Boolean
    End Function
    <DllImport("user32", EntryPoint:="GetWindowThreadProcessId", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function GetWindowThreadProcessId(ByVal hWnd As Integer, ByRef lpdwprocessId As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Window handle held as Integer; zero means nothing is tracked and makes CheckOpenScan return
    ''' True at once.
    ''' </summary>
    Public g_frmCurrentScan As Integer = 0
    Public g_colorResolution As Integer = 200
    Public g_grayResolution As Integer = 200
    ''' <summary>
    ''' Matches the EnumWindows callback shape; returning True keeps the enumeration going.
    ''' </summary>
    Public Delegate Function lpEnumWindowProc(ByVal hwnd As IntPtr, ByVal lParam As Integer) As Boolean
    <DllImport("kernel32", EntryPoint:="GetCurrentThreadId", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function GetCurrentThreadId() As Integer
    End Function
    <DllImport("user32", EntryPoint:="SetForegroundWindow", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function SetForegroundWindow(ByVal hWnd As Integer) As Boolean
    End Function
    <DllImport("user32", EntryPoint:="SetFocus", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function SetFocus(ByVal hWnd As IntPtr) As IntPtr
    End Function
    <DllImport("user32", EntryPoint:="IsWindow", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function IsWindow(ByVal hWnd As Integer) As Boolean
    End Function
    <DllImport("user32", EntryPoint:="CloseWindow", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function CloseWindow(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32", EntryPoint:="PostMessageA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function PostMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function
    Public Const WM_CLOSE As Integer = &H10
    <DllImport("user32", EntryPoint:="SetParent", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function SetParent(ByVal hWndChild As IntPtr, ByVal hWndParent As IntPtr) As Boolean
    End Function
    <DllImport("user32", EntryPoint:="ShowWindowAsync", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' With VBByRefStr the caller must pre-size the string, and nMaxCount caps the characters
    ''' written into it.
    ''' </summary>
    <DllImport("user32", EntryPoint:="GetClassNameA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function GetClassNameA(ByVal hWnd As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpClassName As String, ByVal nMaxCount As Integer) As Integer
    End Function
    Public Function EnumWindowsProc(ByVal hwnd As IntPtr, _
            ByVal lParam As Integer) As Boolean

        Try

            Dim dwProcessId, dwProcessId1 As IntPtr
            Dim dwprocessReturn, dwprocessReturn1 As Integer
            Dim lpProcName As String
            ' The return value is the window's thread id, and the process id comes back through
            ' the ByRef argument.
            dwprocessReturn = GetWindowThreadProcessId(hwnd.ToInt32, dwProcessId)
            ' lParam is read as a window handle, so both the thread and the process of the
            ' reference window are known.
            dwprocessReturn1 = GetWindowThreadProcessId(lParam, dwProcessId1)
            ' Fills the buffer with 255 spaces so GetClassNameA has room to write; the unused tail
            ' stays padded, which the IndexOf checks tolerate.
            lpProcName = New String(" ", 255)
            GetClassNameA(hwnd, lpProcName, 255)
            ' AndAlso and And share one precedence level, so this is one conjunction: same
            ' process, either a different thread or a class name without "WindowsForms10", and no
            ' "GDI+", ".NET" or "UIParent" in the name. For example, a WindowsForms10 window on
            ' the reference thread is skipped, while one on another thread of the same process
            ' passes.
            If dwProcessId.ToInt32 = dwProcessId1.ToInt32 AndAlso _
                (dwprocessReturn <> dwprocessReturn1 Or lpProcName.IndexOf("WindowsForms10") < 0) And _
                lpProcName.IndexOf("GDI+") < 0 And _
                lpProcName.IndexOf(".NET") < 0 And _
                lpProcName.IndexOf("UIParent") < 0 Then
                ' Brings the window forward first, then asks for keyboard focus on it.
                SetForegroundWindow(hwnd.ToInt32)
                SetFocus(hwnd)
            End If

        Catch ex As Exception
            RentaLorLibrary.ProcessError("Global::EnumWindowsProc", ex)
        End Try
        ' Returns True even after a logged exception, so every top-level window is still visited.
        Return True
    End Function
    Public Function EnumWindowsProcClose(ByVal hwnd As IntPtr, _
        ByVal lParam As Integer) As Boolean
        Try
            Dim dwProcessId, dwProcessId1 As IntPtr
            Dim dwprocessReturn, dwprocessReturn1 As Integer
            Dim lpProcName As String
            dwprocessReturn = GetWindowThreadProcessId(hwnd.ToInt32, dwProcessId)
            dwprocessReturn1 = GetWindowThreadProcessId(lParam, dwProcessId1)
            lpProcName = New String(" ", 255)
            GetClassNameA(hwnd, lpProcName, 255)
            ' Uses the same filter as EnumWindowsProc, so this callback closes exactly the windows
            ' that EnumWindowsProc would focus.
            If dwProcessId.ToInt32 = dwProcessId1.ToInt32 AndAlso _
                (dwprocessReturn <> dwprocessReturn1 Or lpProcName.IndexOf("WindowsForms10") < 0) And _
                lpProcName.IndexOf("GDI+") < 0 And _
                lpProcName.IndexOf(".NET") < 0 And _
                lpProcName.IndexOf("UIParent") < 0 Then
                ' CloseWindow only minimizes; WM_CLOSE asks the window to close.
                PostMessage(hwnd, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
            End If
        Catch ex As Exception
            RentaLorLibrary.ProcessError("Global::EnumWindowsProcClose", ex)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns True only when no handle is tracked; in every other case, including a logged
    ''' exception, the result is False.
    ''' </summary>
    Public Function CheckOpenScan(ByVal hwnd As Integer) As Boolean
        Try
            If g_frmCurrentScan = 0 Then
                CheckOpenScan = True
                Exit Function
            End If
            ' The message appears only when another window asks, but the tracked window is raised
            ' in either case.
            If g_frmCurrentScan <> hwnd Then
                MsgBox("Close scanner interface first or finish scanning")
            End If

            SetForegroundWindow(g_frmCurrentScan)
            ' Passes the caller's handle as lParam, so the windows that match share the caller's
            ' process, not necessarily the tracked window's process.
            EnumWindows(AddressOf EnumWindowsProc, hwnd)

            CheckOpenScan = False
        Catch ex As Exception
            RentaLorLibrary.ProcessError("Global::CheckOpenScan", ex)
        End Try
    End Function
End Module
