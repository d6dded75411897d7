Imports System.Runtime.InteropServices

Namespace dortaTor
    ''' <summary>
    ''' The Windows half of IScreenInfo, taken when the platform is Win32NT.
    ''' </summary>
    Public Class ScreenInfo
        Implements IScreenInfo

        Private Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

        <DllImport("user32.dll")>
        Private Shared Function EnumWindows(ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll")>
        Private Shared Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function GetWindowTextLength(ByVal hWnd As IntPtr) As Integer
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
        End Function

        Public Function GetDisplays() As Rectangle() Implements IScreenInfo.GetDisplays
            Dim rectangles As New List(Of Rectangle)
            For Each s As Screen In Screen.AllScreens
                rectangles.Add(s.Bounds)
            Next
            Return rectangles.ToArray()
        End Function

        ''' <summary>
        ''' "Desktop" with Handle 0 first, then the visible top-level windows that have a title.
        ''' </summary>
        Public Function GetWindows() As DesktopCapture.Window() Implements IScreenInfo.GetWindows
            Dim Windows As New List(Of DesktopCapture.Window)
            Dim NewWin As New DesktopCapture.Window
            NewWin.Handle = 0
            NewWin.Title = "Desktop"
            Windows.Add(NewWin)

            EnumWindows(Function(hWnd As IntPtr, lParam As IntPtr)
                            If IsWindowVisible(hWnd) Then
                                Dim l As Integer = GetWindowTextLength(hWnd)
                                If l > 0 Then
                                    Dim title As New System.Text.StringBuilder(l + 1)
                                    GetWindowText(hWnd, title, title.Capacity)
                                    Dim wnd As New DesktopCapture.Window
                                    wnd.Handle = hWnd.ToInt64()
                                    wnd.Title = title.ToString()
                                    Windows.Add(wnd)
                                End If
                            End If
                            Return True
                        End Function, IntPtr.Zero)

            Return Windows.ToArray()
        End Function
    End Class
End Namespace
