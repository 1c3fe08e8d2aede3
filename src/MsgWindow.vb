Imports System.Windows.Forms

''' <summary>
''' Hidden zero-size window that receives WM_INPUT and WM_INPUT_DEVICE_CHANGE
''' messages and forwards them as events.
''' </summary>
Public Class MsgWindow
    Inherits NativeWindow

    Public Event RawInput(ByVal lParam As IntPtr)
    Public Event DeviceChange(ByVal wParam As IntPtr, ByVal lParam As IntPtr)

    Public Sub New()
        Dim cp As New CreateParams()
        cp.Caption = "DrameLix"
        cp.X = 0
        cp.Y = 0
        cp.Width = 0
        cp.Height = 0
        ' Style 0 leaves the window hidden.
        cp.Style = 0
        cp.ExStyle = 128 ' WS_EX_TOOLWINDOW: no taskbar entry, no alt-tab
        ' The window belongs to the creating thread, so only that thread's message loop delivers
        ' its messages.
        CreateHandle(cp)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = BluetoothPad.WM_INPUT Then
            RaiseEvent RawInput(m.LParam)
        ElseIf m.Msg = BluetoothPad.WM_INPUT_DEVICE_CHANGE Then
            RaiseEvent DeviceChange(m.WParam, m.LParam)
        End If
        ' Default processing still runs after subscribers return.
        MyBase.WndProc(m)
    End Sub
End Class
