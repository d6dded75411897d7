Imports System.Drawing

Namespace dortaTor
    Public Class ScreenInfoOSX
        Implements IScreenInfo

        ''' <summary>
        ''' Lists up to eight active displays. On failure it returns the primary screen's bounds.
        ''' Float bounds are converted to integer rectangles.
        ''' </summary>
        Public Function GetDisplays() As Rectangle() Implements IScreenInfo.GetDisplays
            Dim rectangles As New List(Of Rectangle)
            Dim displays(7) As UInt32
            Dim displayCount As UInt32 = 0

            Dim ret As Int32 = CG.CGGetActiveDisplayList(CUInt(displays.Length), displays, displayCount)

            If ret = 0 Then
                ' A zero count runs no iterations and yields an empty array.
                For i As Integer = 0 To displayCount - 1
                    Dim rect As RectangleF = CG.Bounds(displays(i))
                    rectangles.Add(New Rectangle(rect.X, rect.Y, rect.Width, rect.Height))
                Next
            Else
                rectangles.Add(Screen.PrimaryScreen.Bounds)
            End If

            Return rectangles.ToArray()
        End Function

        Public Function GetWindows() As DesktopCapture.Window() Implements IScreenInfo.GetWindows
            Dim Windows As New List(Of DesktopCapture.Window)
            ' Handle 0 stands for the whole desktop, matching the capture's use of 0.
            Dim NewWin As New DesktopCapture.Window
            NewWin.Handle = 0
            NewWin.Title = "Desktop"
            Windows.Add(NewWin)

            For Each wnd As CG.CGWindow In CG.GetWindowList(CG.CGWindowSelectors.Number Or CG.CGWindowSelectors.OwnerName)
                ' Skipped because ID 0 is reserved for the Desktop entry.
                If wnd.ID <> 0 Then
                    Select Case wnd.OwnerName
                        Case "SystemUIServer"
                            'hide
                        Case "Dock"
                            'hide
                        Case "Window Server"
                            'hide
                        Case "Notification Center"
                            'hide
                        Case Else
                            NewWin = New DesktopCapture.Window
                            NewWin.Handle = wnd.ID
                            ' Owner name, so several windows of one application share a title.
                            NewWin.Title = wnd.OwnerName
                            Windows.Add(NewWin)
                    End Select
                End If
            Next

            Return Windows.ToArray()
        End Function

    End Class
End Namespace
