' Declares Win32 user32 and gdi32 entry points, plus the RECT layout they fill, so other code can
' find windows, read their bounds, obtain and release device contexts, and move, restore or focus
' windows. Some declarations pass window handles as Integer and others as IntPtr, so callers must
' convert to match each signature.
Imports System.Runtime.InteropServices
Module M_ウィンドウ関連
    ''' <summary>
    ''' The fields follow the Win32 RECT order and use default sequential layout, which is what
    ''' GetWindowRect fills. Width is Right minus Left; for example, Left 100 and Right 740 give
    ''' 640.
    ''' </summary>
    Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' This is the ShowWindow command value that restores a minimized window. It is a public field,
    ''' not a constant, so other code can overwrite it.
    ''' </summary>
    Public SW_RESTORE As Integer = 9

    ''' <summary>
    ''' The call fills lpRect through ByRef in screen coordinates and returns nonzero on success.
    ''' </summary>
    Public Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    'GetDesktopWindowのAPI宣言（デスクトップウィンドウの取得）
    Declare Function GetDesktopWindow _
                      Lib "user32" () As IntPtr
    'HDCを取得するAPI宣言（DCを取得）
    Declare Function GetDC _
                     Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    ''' <summary>
    ''' Unlike GetDC, which covers only the client area, this DC includes the title bar and borders.
    ''' Each DC obtained from either call has to be returned with ReleaseDC.
    ''' </summary>
    Declare Function GetWindowDC _
                    Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    'HDCを解放するAPI関数の宣言
    Public Declare Function ReleaseDC _
                    Lib "user32" (ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Integer
    'DCと関連付けられたビットマップを作成するAPI関数の宣言
    Private Declare Function CreateCompatibleBitmap _
             Lib "gdi32" (ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    ' 「MoveWindow」は、子ウィンドウの位置やサイズを変更
    Declare Function MoveWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Integer) As Integer
    'ウィンドウを閉じる API宣言
    Declare Function CloseWindow Lib "user32" (ByVal hwnd As IntPtr) As Integer
    ' 「GetWindow」は、特定ウィンドウから見て特定の関係にあるウィンドウのハンドルを返す。
    Declare Function GetWindow Lib "user32.dll" (ByVal hWnd As Integer, ByVal uCmd As Integer) As Integer
    ' 「FindWindowEx」は、検索条件に一致する最初の子ウィンドウのハンドルを返す。
    Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hWnd1 As Integer, ByVal hWnd2 As Integer, ByVal lpsz1 As String, ByVal lpsz2 As String) As Integer
    ' 「FindWindow」関数は、クラス名称と一致するかつウィンドウ名称と一致するトップレベルウィンドウのハンドルを返す。
    Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    ' 「GetForegroundWindow」はフォアグラウンドウィンドウのハンドルを返す。
    Declare Function GetForegroundWindow Lib "user32" () As Integer
    ' 「SetWindowPos」は、ウィンドウの位置とサイズの変更・Ｚオーダーの変更・サイズの変更を行う。
    <DllImport("user32.dll", EntryPoint:="SetWindowPos", CharSet:=CharSet.Auto)>
    Public Function SetWindowPos(ByVal hWnd As System.IntPtr, ByVal hWndInsertAfter As Int32, ByVal x As Int32, ByVal y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal uFlags As Int32) As System.Boolean
    End Function
    ''' <summary>
    ''' Windows may refuse to bring a window forward for a process that is not in the foreground, in
    ''' which case this returns False.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Public Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' The show command is posted to the window's own thread without waiting for it, so this call
    ''' does not block on a hung target window.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ShowWindowAsync")>
    Public Function ShowWindowAsync(ByVal hWnd As IntPtr, ByVal nCmdShow As Int32) As Boolean
    End Function
    ''' <summary>
    ''' A True result marks a minimized window, which is the state that SW_RESTORE undoes.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="IsIconic")>
    Public Function IsIconic(ByVal hWnd As IntPtr) As Boolean
    End Function
End Module
