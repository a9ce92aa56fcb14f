Imports System.Runtime.InteropServices

''' <summary>
''' user32 window-style calls used to hide the close box of the task windows. Where user32 is not
''' there (Mono on Linux) the calls change nothing.
''' </summary>
Friend NotInheritable Class NativeMethods
    Friend Const GWL_STYLE As Integer = -16
    Friend Const WS_SYSMENU As Long = &H80000L

    <DllImport("user32.dll", EntryPoint:="GetWindowLong", SetLastError:=True)>
    Private Shared Function GetWindowLong32(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLong", SetLastError:=True)>
    Private Shared Function SetWindowLong32(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    Friend Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
        Try
            Return GetWindowLong32(hWnd, nIndex)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return 0
        End Try
    End Function

    Friend Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Long) As Integer
        Try
            Return SetWindowLong32(hWnd, nIndex, CInt(dwNewLong))
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return 0
        End Try
    End Function

    Private Sub New()
    End Sub
End Class
