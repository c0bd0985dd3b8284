' Starts or attaches to the MDrafWin.Application COM object and opens the command-line file in it,
' then restores its main window if minimized. Main first waits briefly while other SpiritExec64
' copies are running, then looks for exactly one MDrafSpr64 process to take its window handle. It
' creates the COM object only when no such process exists; otherwise it attaches with GetObject.
' After OpenFile the handle is looked up again, from the process or by title with getSpiritWindow.
' Every failure shows a message box and ends the program.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Module Module1
    Public Declare Function GlobalFindAtom Lib "kernel32" Alias "GlobalFindAtomA" (ByVal lpString As String) As Short
    Public Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Public Declare Function GetForegroundWindow Lib "user32" () As Integer
    Public Declare Function GetNextWindow Lib "user32" Alias "GetWindow" (ByVal hwnd As Integer, ByVal wFlag As Integer) As Integer
    Public Declare Function GetTopWindow Lib "user32" (ByVal hwnd As Integer) As Integer
    Public Declare Function IsIconic Lib "USER32" (ByVal hWnd As Integer) As Integer
    Public Declare Function OpenIcon Lib "USER32" (ByVal hWnd As Integer) As Boolean
    <System.Runtime.InteropServices.DllImport("User32", EntryPoint:="ShowWindow")>
    Private Function ShowWindow(ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    End Function

    Private Const GW_HWNDNEXT As Short = 2
    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Private Const KEY_QUERY_VALUE As Integer = 1
    Private Const SW_SHOWNORMAL As Short = 1
    Private Const SW_MAXIMIZE As Short = 3
    Private Const SW_RESTORE As Short = 9
    <System.Runtime.InteropServices.DllImport("User32", EntryPoint:="SetForegroundWindow")>
    Private Function SetForegroundWindow(ByVal hwnd As Integer) As Integer
    End Function
    Public Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Public Declare Function RegQueryValueEx Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    ''' <summary>
    ''' Walks the window Z-order from the foreground window via GW_HWNDNEXT and returns the first
    ''' handle whose title starts with the 13 characters "M-Draf Spirit", or 0 when the chain runs
    ''' out.
    ''' </summary>
    Public Function getSpiritWindow() As Long
        Dim MyWindowHandle As Integer
        Dim MyWindowText As String
        ' One 128-character buffer is reused for every window's title, matching the cch passed to
        ' GetWindowText.
        MyWindowText = New String(Chr(0), 128)
        MyWindowHandle = GetForegroundWindow
        While True
            If (MyWindowHandle = 0) Then '自身のウィンドウハンドルがなくなったら抜け出す
                getSpiritWindow = 0
                Exit Function
            End If

            GetWindowText(MyWindowHandle, MyWindowText, 128)
            If (Left(MyWindowText, 13) = "M-Draf Spirit") Then
                getSpiritWindow = MyWindowHandle
                Exit Function
            End If
            MyWindowHandle = GetNextWindow(MyWindowHandle, GW_HWNDNEXT)
        End While
    End Function


    Sub Main()
        Dim CommandLineWithParam As String = ""
        Dim windowHandle As Integer
        Dim isLoading As Boolean
        Dim Spirit As Object = Nothing

        Dim p As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("SpiritExec64")
        ' The count includes this process, so a value above 1 means another copy is running.
        Dim copyCount = p.Length


        Dim listCount As Integer = 0
        Dim generate As New Random()
        ' A random pause of 0 to 999 ms keeps copies started together from polling in step.
        Dim nap As Integer = generate.Next(1000)
        ' Stops as soon as the process count changes, or after three pauses; with nap = 400 the
        ' wait is at most 1.2 s.
        While copyCount > 1 And listCount < 3 '他のspiritExec64が起動中ならば待つ もしも３度で抜ける。（この場合は他のSpirit～に残されるCommandlineの問題になる）
            System.Threading.Thread.Sleep(nap)
            p = System.Diagnostics.Process.GetProcessesByName("SpiritExec64")
            If copyCount <> p.Length Then Exit While
            listCount = listCount + 1

        End While

        Dim pa As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("MDrafSpr64")
        ' A handle is taken only when exactly one MDrafSpr64 runs; with two or more, the handle
        ' stays 0 and the code below skips CreateObject and attaches with GetObject.
        If pa.Length = 1 Then
            windowHandle = pa(0).MainWindowHandle
            ' MainWindowHandle is 0 when the process has no main window yet.
            If windowHandle > 0 Then
                If IsIconic(windowHandle) Then ShowWindow(windowHandle, SW_RESTORE)
            End If
        Else
            windowHandle = 0
        End If

        'SpriritExecsがそれぞれ順番に起動しようとしてMdrafSpr64のプロセスが立ち上がっていなくてもSpiritWindowを起動するのはけっこうつらい
        If pa.Length = 0 And windowHandle = 0 Then
            Dim kySpir20 As String = "MdrafSpirit20XX_MIXV2.0_KGS_MUTOH"
            isLoading = GlobalFindAtom(kySpir20) = 0 'Spiritの起動済みチェック
            If isLoading = False Then
            End If
            Spirit = CreateObject("MDrafWin.Application")
            System.Threading.Thread.Sleep(1000)
            If Spirit Is Nothing Then

                MsgBox("Spiritを起動できません。０")
                End
            End If
        End If
        ' Command() holds the arguments after the program name, passed unchanged to OpenFile.
        CommandLineWithParam = Command()
        If Spirit Is Nothing Then
            ' An empty path with a class name attaches to an already running instance.
            Spirit = GetObject("", "MDrafWin.Application")
        End If
        If Spirit Is Nothing Then
            MsgBox("Spiritを起動できません。４")
            End
        End If
        Spirit.Visible = True
        Spirit.Enable = True
        AppActivate(Spirit.Caption) 'Spiritをアクティベート
        Dim IsOpenOmit As Boolean = Spirit.GetOpenOmit
        ' The initial dialog is suppressed when GetOpenOmit reports true.
        Spirit.OpenInitDlg = Not IsOpenOmit
        Spirit.OpenFile(CommandLineWithParam)
        Spirit = Nothing
        ' The process may only have appeared after the COM object was created, so the handle is
        ' looked up again here.
        If windowHandle = 0 Then
            Dim Pr = System.Diagnostics.Process.GetProcessesByName("MDrafSpr64")
            If Pr.Length = 1 Then
                windowHandle = Pr(0).MainWindowHandle
            Else
                windowHandle = getSpiritWindow()
            End If
        End If


        If windowHandle > 0 Then
            If IsIconic(windowHandle) Then ShowWindow(windowHandle, SW_RESTORE)

        Else
            MsgBox("MDrafSprのハンドルが取得できませんでした")
        End If
        End
    End Sub
End Module
