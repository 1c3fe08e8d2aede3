Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The run mode: DrameLix.exe with its window and message loop, fed through the device
''' table and the input file, its JSON lines read from stdout.</summary>
Public Class RunTests

    ' The pen (handle 11): Bluetooth-named, its address A1B2C3D4E5F6 on its parent node.
    Private Const PenPath = "HID#{00001124-0000-1000-8000-00805f9b34fb}_PEN#1#IF"
    ''' <summary>
    ''' PenPath without its third #-segment; the started, lock, arrived and removed lines carry this
    ''' key form, not the path.
    ''' </summary>
    Private Const PenKey = "HID#{00001124-0000-1000-8000-00805f9b34fb}_PEN#IF"
    ' A USB mouse (12) and another Bluetooth-named mouse with no address (13).
    Private Const UsbPath = "HID#VID_046D&PID_C077#1#IF"
    Private Const OtherPath = "BTHENUM#OTHER#1#IF"
    Private Const Arrived = "{""t"":""arrived"",""device"":""" & PenKey & """}"
    Private Const Removed = "{""t"":""removed"",""device"":""" & PenKey & """}"

    ''' <summary>
    ''' Only the pen's mouse row depends on withPen, so the node and bt rows stay when the pen is
    ''' gone; penLive fills handle 11's live column, penConnected the bt row's link state, and
    ''' withUsb drops handle 12.
    ''' </summary>
    Private Shared Function Table(Optional withPen As Boolean = True, Optional penLive As Integer = 1,
                                  Optional penConnected As Integer = 1, Optional withUsb As Boolean = True) As String
        Dim lines As New List(Of String)
        If withPen Then lines.Add("mouse 11 " & penLive & " " & PenPath & " HID\PEN\1")
        lines.Add("node HID\PEN\1 BTHENUM\{00001124}_PEN\A1B2C3D4E5F6_C00000000")
        If withUsb Then lines.Add("mouse 12 1 " & UsbPath & " -")
        lines.Add("mouse 13 1 " & OtherPath & " -")
        lines.Add("keyboard 14 1 HID#KBD#1#IF -")
        lines.Add("bt A1B2C3D4E5F6 " & penConnected & " Pen")
        Return String.Join(vbLf, lines) & vbLf
    End Function

    Private Shared Function Move(dx As Integer, dy As Integer) As String
        Return "{""t"":""move"",""dx"":" & dx & ",""dy"":" & dy & "}"
    End Function

    ''' <summary>Starts the program and reads its started and devices lines.</summary>
    Private Shared Function Start(args As String, Optional table As String = Nothing) As DrameLixRun
        ' Nothing as table means the default Table(), with pen, USB mouse, other mouse and
        ' keyboard.
        Dim run As New DrameLixRun(If(table, RunTests.Table()), args)
        ' Every normal start emits started and then devices before anything else; consuming both
        ' here lets each test begin at the first event line.
        Assert.StartsWith("{""t"":""started"",", run.NextLine())
        Assert.StartsWith("{""t"":""devices"",", run.NextLine())
        Return run
    End Function

    ''' <summary>
    ''' Lines must come in this order; a line that never comes makes NextLine return Nothing after
    ''' its wait, which fails the equality.
    ''' </summary>
    Private Shared Sub Expect(run As DrameLixRun, ParamArray lines As String())
        For Each line In lines
            Assert.Equal(line, run.NextLine())
        Next
    End Sub

    <Fact>
    Public Sub LockByNameReportsPresentPen()
        Using run As New DrameLixRun(Table(), "--lock """ & PenPath & """")
            Expect(run, "{""t"":""started"",""locked"":""" & PenKey & """}")
            ' All three mice rows are live, so the live array has three true entries; the pen is
            ' live and connected, so arrived follows.
            Assert.StartsWith("{""t"":""devices"",""live"":[true,true,true]", run.NextLine())
            Expect(run, Arrived)
        End Using
    End Sub

    ''' <summary>A known link state decides; with none, a Bluetooth-named device is absent and any
    ''' other present; a device that is not listed or does not open is absent.</summary>
    <Theory>
    <InlineData(PenPath, 1, 1, True)>
    <InlineData(PenPath, 1, 0, False)>
    <InlineData(PenPath, 0, 1, False)>
    <InlineData(OtherPath, 1, 1, False)>
    <InlineData(UsbPath, 1, 1, True)>
    <InlineData("HID#GONE#1#IF", 1, 1, False)>
    Public Sub PresenceRuleAtStart(lockPath As String, penLive As Integer, penConnected As Integer, present As Boolean)
        Using run = Start("--lock """ & lockPath & """", Table(penLive:=penLive, penConnected:=penConnected))
            ' When the pen is judged absent no arrived line may come, so the devices answer to
            ' list must be the very next line.
            If present Then Assert.StartsWith("{""t"":""arrived"",", run.NextLine())
            run.Send("list")
            Assert.StartsWith("{""t"":""devices"",", run.NextLine())
        End Using
    End Sub

    <Fact>
    Public Sub LearnsPenOnFifthMoveWhileDown()
        Using run = Start("")
            ' A mouse that does not look Bluetooth is never learned.
            run.Input("input 12 1 0 0", "input 12 0 1 1", "input 12 0 1 1", "input 12 0 1 1",
                      "input 12 0 1 1", "input 12 0 1 1", "input 12 0 1 1", "input 12 2 0 0")
            ' Handle 12's press, six moves and release produce nothing; the pen's press and five
            ' moves give lock and down, and only the fifth move's delta is echoed.
            run.Input("input 11 1 0 0", "input 11 0 1 1", "input 11 0 2 2", "input 11 0 3 3", "input 11 0 4 4",
                      "input 11 0 5 -5")
            Expect(run, "{""t"":""lock"",""device"":""" & PenKey & """}", "{""t"":""down""}", Move(5, -5))
        End Using
    End Sub

    ''' <summary>A button-up disarms learning, moves while disarmed or from another handle do not
    ''' count, and a new press starts the count again.</summary>
    <Fact>
    Public Sub LearningRearmsOnNewPress()
        Using run = Start("")
            ' The release comes before a fifth move, the two moves after it are disarmed, handle
            ' 13's move is ignored, and after the new press 3,3 ×4 then 50,60 make five, so 50,60
            ' triggers the lock.
            run.Input("input 11 1 0 0", "input 11 0 1 1", "input 11 0 1 1", "input 11 0 1 1", "input 11 0 1 1",
                      "input 11 2 0 0", "input 11 0 2 2", "input 11 0 2 2",
                      "input 11 1 0 0", "input 11 0 3 3", "input 13 0 9 9", "input 11 0 3 3", "input 11 0 3 3",
                      "input 11 0 3 3", "input 11 0 50 60")
            Expect(run, "{""t"":""lock"",""device"":""" & PenKey & """}", "{""t"":""down""}", Move(50, 60))
        End Using
    End Sub

    ''' <summary>Only the locked pen draws, and only while its button is down.</summary>
    <Fact>
    Public Sub LockedPenStrokes()
        Using run = Start("--lock """ & PenPath & """")
            Expect(run, Arrived)
            ' Moves before the press or after the release, and all input from 12 and 13, produce
            ' nothing; the pen's press, two moves, release and new press yield exactly the five
            ' lines below.
            run.Input("input 11 0 9 9", "input 12 1 0 0", "input 13 1 5 5", "input 11 1 0 0", "input 11 0 1 2",
                      "input 12 0 7 7", "input 13 0 8 8", "input 11 0 3 4", "input 11 2 0 0", "input 11 0 5 5",
                      "input 13 2 0 0", "input 11 1 0 0")
            Expect(run, "{""t"":""down""}", Move(1, 2), Move(3, 4), "{""t"":""up""}", "{""t"":""down""}")
        End Using
    End Sub

    ''' <summary>Notifications, packets and the 2 s poll each report a change once.</summary>
    <Fact>
    Public Sub PenPresenceChanges()
        Using run = Start("--lock """ & PenPath & """")
            Expect(run, Arrived)
            ' The table is rewritten before each notification, so the check that follows it sees
            ' the new state.
            run.WriteTable(Table(withPen:=False))
            run.Input("removal 11")
            Expect(run, Removed)
            run.WriteTable(Table())
            run.Input("arrival 11")
            Expect(run, Arrived)
            ' A packet from handle 11 right after its removal counts as presence again, so removed
            ' is followed at once by arrived.
            run.Input("removal 11", "input 11 0 1 1")
            Expect(run, Removed, Arrived)
            ' No notification here: the changed link state is found only by the periodic poll.
            run.WriteTable(Table(penConnected:=0))
            Expect(run, Removed)
            run.WriteTable(Table())
            Expect(run, Arrived)
            ' Waiting past another poll interval, the next line must be the devices answer, so the
            ' poll did not report the unchanged pen a second time.
            Thread.Sleep(2500)
            run.Send("list")
            Assert.StartsWith("{""t"":""devices"",", run.NextLine())
        End Using
    End Sub

    ''' <summary>list follows the table as it is now, other lines are ignored, and quit or the end
    ''' of stdin unregisters raw input and ends with exit code 0.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub StdinCommands(endOfInput As Boolean)
        Using run = Start("")
            run.WriteTable(Table(withUsb:=False))
            run.Send("hello")
            run.Send("list")
            ' The table changed after start, and list reflects it without the USB mouse; the
            ' unknown hello line produced no output before it.
            Assert.EndsWith(",""list"":[""" & PenKey & """,""BTHENUM#OTHER#IF""]}", run.NextLine())
            If endOfInput Then run.Program.StandardInput.Close() Else run.Send("quit")
            run.ExpectExit()
            ' The program's stderr must name RIDEV_REMOVE, showing raw input was unregistered on
            ' both ways of ending.
            Assert.Contains("RIDEV_REMOVE", run.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub EndsWhenParentEnds()
        ' A sleep process serves as parent; once it is killed the program must exit by itself
        ' within 5 s.
        Using parent = Process.Start("sleep", "60")
            Using run = Start("--parent " & parent.Id)
                parent.Kill()
                parent.WaitForExit()
                run.ExpectExit(5)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ParentThatIsNotANumberLeavesWatchdogOff()
        Using run = Start("--parent abc")
            ' With a non-numeric parent id the program must still be running after the wait and
            ' still answer list.
            Thread.Sleep(2500)
            Assert.False(run.Program.HasExited)
            run.Send("list")
            Assert.StartsWith("{""t"":""devices"",", run.NextLine())
        End Using
    End Sub

    <Fact>
    Public Sub RegistrationErrorStillAnswersCommands()
        Using run As New DrameLixRun(Table(), "", withInput:=False)
            ' The error line is the first stdout line and the next one answers list, so no started
            ' or devices line comes in between.
            Expect(run, "{""t"":""error"",""msg"":""RegisterRawInputDevices failed: 2""}")
            run.Send("list")
            Assert.StartsWith("{""t"":""devices"",", run.NextLine())
            run.Send("quit")
            run.ExpectExit()
        End Using
    End Sub

    <Fact>
    Public Sub IsBluetoothMousePresentReadsMouseNames()
        Dim folder = Path.Combine(Path.GetTempPath(), "dramelix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim tablePath = Path.Combine(folder, "devices.txt")
        Try
            ' This sets the variable for the whole test process, hence the reset in Finally;
            ' BluetoothPad runs in-process here, not under mono.
            Environment.SetEnvironmentVariable("STUB_DEVICES", tablePath)
            Dim pad As New DrameLix.BluetoothPad()
            ' The table file exists only after the pad is built, so the pad reads it during
            ' IsBluetoothMousePresent.
            File.WriteAllText(tablePath, Table())
            Assert.True(pad.IsBluetoothMousePresent())
            Assert.Equal("Mouse devices: " & PenPath & " | " & UsbPath & " | " & OtherPath, pad.LastInfo)
            ' Only a USB mouse and a BTHENUM keyboard remain; the result is False and LastInfo
            ' lists just the mouse, so keyboards are not counted.
            File.WriteAllText(tablePath, "mouse 12 1 " & UsbPath & " -" & vbLf & "keyboard 14 1 BTHENUM#KBD#1#IF -" & vbLf)
            Assert.False(pad.IsBluetoothMousePresent())
            Assert.Equal("Mouse devices: " & UsbPath, pad.LastInfo)
        Finally
            Environment.SetEnvironmentVariable("STUB_DEVICES", Nothing)
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
