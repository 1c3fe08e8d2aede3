Imports System.Text
Imports System.Threading

Module Program

    Private pad As BluetoothPad
    Private win As MsgWindow

    ''' <summary>
    ''' Both timers are kept in module fields so they stay referenced; an unreferenced
    ''' System.Threading.Timer can be collected and stop firing.
    ''' </summary>
    Private parentTimer As Timer
    Private presenceTimer As Timer

    ' Console output from multiple threads (device callbacks, stdin
    ' responses, timers) must be serialized to keep each JSON line
    ' atomic on the stdout pipe.
    Private ReadOnly OutLock As New Object

    ' [--lock <name>] [--parent <pid>] [--list]
    '
    ' --lock <name>     device name or path to claim.
    ' --parent <pid>    watchdog: exit if the parent process dies.
    ' --list            print the device list and exit.
    '
    ' Events (one JSON object per line) on stdout.  Commands (one word per line)
    ' on stdin:  list  |  quit  -- any other line is ignored.
    <STAThread>
    Sub Main(args As String())
        Try
            ' Redirected stdout follows the console output code page; emit real
            ' UTF-8 so special characters in device names survive the receiver.
            Console.OutputEncoding = New UTF8Encoding(False)
        Catch
        End Try

        Dim lockName As String = ""
        Dim listOnly As Boolean = False
        Dim parentPid As Integer = -1

        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i).ToLowerInvariant()
                Case "--list" : listOnly = True
                Case "--lock"
                    ' A trailing --lock or --parent with no value after it is ignored.
                    If i + 1 < args.Length Then
                        lockName = args(i + 1)
                        i += 1
                    End If
                Case "--parent"
                    If i + 1 < args.Length Then
                        ' TryParse leaves parentPid at 0 on a bad number, so the watchdog below
                        ' stays off instead of failing.
                        Integer.TryParse(args(i + 1), parentPid)
                        i += 1
                    End If
            End Select
            i += 1
        End While

        ' --list: enumerate devices, print them, exit.  No BluetoothPad/window.
        If listOnly Then
            ' Runs without the window or message loop, so the process ends right after this one
            ' line.
            EmitDevices()
            Return
        End If

        pad = New BluetoothPad()
        pad.LockedDeviceName = lockName
        AddHandler pad.PenDown, AddressOf OnPenDown
        AddHandler pad.PenMove, AddressOf OnPenMove
        AddHandler pad.PenUp, AddressOf OnPenUp
        AddHandler pad.DeviceLocked, AddressOf OnDeviceLocked
        AddHandler pad.DeviceArrived, AddressOf OnDeviceArrived
        AddHandler pad.DeviceRemoved, AddressOf OnDeviceRemoved

        win = New MsgWindow()
        AddHandler win.RawInput, AddressOf OnRawInput
        AddHandler win.DeviceChange, AddressOf OnDeviceChange

        If pad.Start(win.Handle) Then
            Emit("{""t"":""started"",""locked"":" & JsonStr(pad.LockedDeviceName) & "}")
            EmitDevices()
            ' Report a locked device that is already present, and seed the
            ' presence baseline accordingly.
            Dim initialArrived = pad.IsLocked AndAlso pad.IsLockedDevicePresent()
            If initialArrived Then
                Emit("{""t"":""arrived"",""device"":" & JsonStr(pad.LockedDeviceName) & "}")
            End If
            ' Seeded with the same value that decided whether the arrived event above was sent.
            pad.SetPresenceBaseline(initialArrived)
        Else
            Emit("{""t"":""error"",""msg"":" & JsonStr(pad.LastInfo) & "}")
        End If

        ' Stdin reader (background).
        Dim t As New Thread(AddressOf StdinLoop)
        t.IsBackground = True
        t.Start()

        ' Optional parent-watch.
        If parentPid > 0 Then
            parentTimer = New Timer(AddressOf CheckParent,
                                    parentPid, 1000, 1000)
        End If

        ' Presence poll of the claimed device.
        presenceTimer = New Timer(AddressOf CheckPresence, Nothing, 2000, 2000)

        ' Runs a message loop with no form on this STA thread; the hidden window only receives
        ' WM_INPUT while it runs, and it returns only after Application.Exit.
        Application.Run()
    End Sub

    ' Re-check whether the claimed device is still present.
    Private Sub CheckPresence(ByVal state As Object)
        Try
            If pad IsNot Nothing Then pad.PollPresence()
        Catch
        End Try
    End Sub

    Private Sub CheckParent(ByVal state As Object)
        Try
            ' Throws when no process has this id, which is taken to mean the parent has exited.
            Process.GetProcessById(CInt(state))
        Catch
            Try
                If pad IsNot Nothing Then pad.Stop()
            Catch
            End Try
            Environment.Exit(0)
        End Try
    End Sub

    ' -- subscribers --

    Private Sub OnRawInput(ByVal lParam As IntPtr)
        ' Raised from WndProc, so input handling and the pen events it raises run on the
        ' message-loop thread.
        pad.ProcessInput(lParam)
    End Sub

    Private Sub OnDeviceChange(ByVal wParam As IntPtr, ByVal lParam As IntPtr)
        pad.ProcessDeviceChange(wParam, lParam)
    End Sub

    Private Sub OnDeviceArrived(ByVal deviceName As String)
        Emit("{""t"":""arrived"",""device"":" & JsonStr(deviceName) & "}")
    End Sub

    Private Sub OnDeviceRemoved(ByVal deviceName As String)
        Emit("{""t"":""removed"",""device"":" & JsonStr(deviceName) & "}")
    End Sub

    Private Sub OnPenDown()
        Emit("{""t"":""down""}")
    End Sub

    Private Sub OnPenMove(ByVal dx As Integer, ByVal dy As Integer)
        Emit("{""t"":""move"",""dx"":" & dx.ToString() & ",""dy"":" & dy.ToString() & "}")
    End Sub

    Private Sub OnPenUp()
        Emit("{""t"":""up""}")
    End Sub

    Private Sub OnDeviceLocked(ByVal deviceName As String)
        Emit("{""t"":""lock"",""device"":" & JsonStr(deviceName) & "}")
    End Sub

    ' -- stdin --

    Private Sub StdinLoop()
        Try
            While True
                Dim line = Console.In.ReadLine()
                ' Null means stdin reached end of stream, e.g. the parent closed the pipe; that
                ' shuts down the same way as quit.
                If line Is Nothing Then Exit While
                Select Case line.Trim().ToLowerInvariant()
                    Case "quit" : Exit While
                    Case "list" : EmitDevices()
                End Select
            End While
        Catch
        End Try
        ' Stop the pad and its callbacks before closing the message loop.
        Try
            If pad IsNot Nothing Then pad.Stop()
        Catch
        End Try
        Try : Application.Exit() : Catch : End Try
        ' Ends the process from this background thread without waiting for the message loop to
        ' return.
        Environment.Exit(0)
    End Sub

    ' -- output --

    Private Sub EmitDevices()
        ' Every array below follows the order of this list, so index k describes the same device
        ' in each; an empty list gives five empty arrays.
        Dim list = BluetoothPad.GetMouseDeviceNames()
        Dim sb As New StringBuilder()
        sb.Append("{""t"":""devices"",""live"":[")
        For k As Integer = 0 To list.Count - 1
            If k > 0 Then sb.Append(",")
            sb.Append(If(BluetoothPad.IsDeviceLive(list(k)), "true", "false"))
        Next
        ' Link state per device (null = can't tell, true = connected,
        ' false = disconnected).
        sb.Append("],""linked"":[")
        For k As Integer = 0 To list.Count - 1
            If k > 0 Then sb.Append(",")
            Dim linked = BluetoothPad.IsLinkConnected(list(k))
            If linked Is Nothing Then
                sb.Append("null")
            Else
                sb.Append(If(linked.Value, "true", "false"))
            End If
        Next
        ' Friendly names go in their own array, parallel to 'list'.
        sb.Append("],""names"":[")
        For k As Integer = 0 To list.Count - 1
            If k > 0 Then sb.Append(",")
            sb.Append(JsonStr(BluetoothPad.DeviceFriendlyName(list(k))))
        Next
        ' Per-device link diagnostic.
        sb.Append("],""resolve"":[")
        For k As Integer = 0 To list.Count - 1
            If k > 0 Then sb.Append(",")
            sb.Append(JsonStr(BluetoothPad.LinkDiagnostic(list(k))))
        Next
        sb.Append("],""list"":[")
        For k As Integer = 0 To list.Count - 1
            If k > 0 Then sb.Append(",")
            sb.Append(JsonStr(BluetoothPad.DeviceKey(list(k))))
        Next
        sb.Append("]}")
        Emit(sb.ToString())
    End Sub

    Private Sub Emit(ByVal json As String)
        SyncLock OutLock
            ' Flushing inside the lock puts each event on the pipe as a whole line before another
            ' thread can write.
            Console.Out.WriteLine(json)
            Console.Out.Flush()
        End SyncLock
    End Sub

    Private Function JsonStr(ByVal s As String) As String
        ' Null becomes an empty JSON string, never JSON null.
        If s Is Nothing Then Return """"""
        Dim sb As New StringBuilder()
        sb.Append(""""c)
        For Each c As Char In s
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case ControlChars.Back : sb.Append("\b")
                Case ControlChars.Tab : sb.Append("\t")
                Case ControlChars.Lf : sb.Append("\n")
                Case ControlChars.FormFeed : sb.Append("\f")
                Case ControlChars.Cr : sb.Append("\r")
                Case Else
                    If c < " "c Then
                        sb.Append("\u").Append(AscW(c).ToString("x4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        sb.Append(""""c)
        Return sb.ToString()
    End Function

End Module
