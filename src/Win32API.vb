Imports System.Text

''' <summary>
''' user32 window enumeration, used by GetActiveProcesses.
''' </summary>
Public NotInheritable Class Win32API
    ''' <summary>
    ''' Private, so the class is never created and only holds the shared declarations below.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' EnumWindows calls this once for each top-level window; returning False stops the enumeration
    ''' early.
    ''' </summary>
    Public Delegate Function EnumWindowsProc(hWnd As Integer, lParam As Integer) As Boolean

    Public Declare Function EnumWindows Lib "user32" (lpEnumFunc As EnumWindowsProc, lParam As Integer) As Boolean
    Public Declare Auto Function GetWindowText Lib "user32" (hWnd As Integer, lpString As StringBuilder, nMaxCount As Integer) As Integer
    Public Declare Auto Function GetClassName Lib "user32" (hWnd As Integer, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
End Class
