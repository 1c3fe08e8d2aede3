''' <summary>--list: one devices line from the device table, then exit code 0.</summary>
Public Class ListTests

    ''' <summary>
    ''' List runs --list with no input file, so no registration is attempted. It keeps the first
    ''' stdout line. The second NextLine must then give Nothing, which happens once the output
    ''' handler has completed the collection or after the wait times out. Only then is exit code 0
    ''' checked.
    ''' </summary>
    Private Shared Function List(table As String) As String
        Using run As New DrameLixRun(table, "--list", withInput:=False)
            Dim line = run.NextLine()
            Assert.Null(run.NextLine())
            run.ExpectExit()
            Return line
        End Using
    End Function

    <Fact>
    Public Sub ListsMiceInTableOrder()
        ' The table mixes a # line, two mice, a keyboard, a parent node and a bt row; the bt name
        ' carries a quote, a tab, a backslash and é, so the expected JSON checks escaping as \",
        ' \t and \\ while é passes through the UTF-8 reader.
        Dim table =
            "# a Bluetooth pen whose address is on its parent node" & vbLf &
            "mouse 101 1 \\?\HID#{00001124-0000-1000-8000-00805f9b34fb}_VID&0002054c_PID&0268#9&2b3c&0&0000#{378de44c-56ef-11d1-bc8c-00a0c91405dd} HID\{00001124-0000-1000-8000-00805f9b34fb}_VID&0002054c_PID&0268\9&2b3c&0&0000" & vbLf &
            "node HID\{00001124-0000-1000-8000-00805f9b34fb}_VID&0002054c_PID&0268\9&2b3c&0&0000 BTHENUM\{00001124-0000-1000-8000-00805f9b34fb}_VID&0002054c_PID&0268\8&1a2b&0&A1B2C3D4E5F6_C00000000" & vbLf &
            "keyboard 102 1 \\?\HID#VID_046D&PID_C31C#7&5e6f&0&0000#{884b96c3-56ef-11d1-bc8c-00a0c91405dd} HID\VID_046D&PID_C31C\7&5e6f&0&0000" & vbLf &
            "mouse 103 1 \\?\HID#VID_046D&PID_C077#7&1a2b&0&0000#{378de44c-56ef-11d1-bc8c-00a0c91405dd} HID\VID_046D&PID_C077\7&1a2b&0&0000" & vbLf &
            "bt A1B2C3D4E5F6 1 Pen ""Q""" & vbTab & "\ é" & vbLf
        ' One entry per mouse in table order, keyboard left out: the first mouse takes its address
        ' from its parent node's id before _C, so it is linked with the bt name. The second has no
        ' address, so it shows twelve zeros, null and an empty name. list drops each path's
        ' instance segment.
        Assert.Equal(
            "{""t"":""devices"",""live"":[true,true],""linked"":[true,null],""names"":[""Pen \""Q\""\t\\ é"",""""]," &
            """resolve"":[""HID\\{00001124-0000-1000-8000-00805f9b34fb}_VID&0002054c_PID&0268\\9&2b3c&0&0000 | A1B2C3D4E5F6"",""HID\\VID_046D&PID_C077\\7&1a2b&0&0000 | 000000000000""]," &
            """list"":[""\\\\?\\HID#{00001124-0000-1000-8000-00805f9b34fb}_VID&0002054c_PID&0268#{378de44c-56ef-11d1-bc8c-00a0c91405dd}"",""\\\\?\\HID#VID_046D&PID_C077#{378de44c-56ef-11d1-bc8c-00a0c91405dd}""]}",
            List(table))
    End Sub

    ''' <summary>The address comes from a DEV_ id two parents up, from a _C id before a DEV_ one,
    ''' and from the path itself when the interface has no instance id.</summary>
    <Fact>
    Public Sub FindsAddressInIdsAndPath()
        ' 201's address sits in a DEV_ segment two node hops up; 202's own id holds both a DEV_
        ' and a _C address, and the expected 001122334455 shows _C wins; 203 has "-" as instance
        ' id, so its address comes from the path and resolve starts empty.
        Dim table =
            "mouse 201 1 HID#BLEPEN#1#IF HID\BLEPEN\1" & vbLf &
            "node HID\BLEPEN\1 BTHLEDEVICE\{00001812}_PEN\2" & vbLf &
            "node BTHLEDEVICE\{00001812}_PEN\2 BTHLE\DEV_112233445566\3" & vbLf &
            "mouse 202 0 HID#BOTH#1#IF BTHENUM\X\DEV_AAAAAAAAAAAA&0&001122334455_C00000000" & vbLf &
            "mouse 203 1 HID#NOID_0A0B0C0D0E0F_C#1#IF -" & vbLf &
            "bt 112233445566 0 BLE" & vbLf &
            "bt 001122334455 1 Both" & vbLf
        ' linked follows the bt rows (connected 0 gives false, 1 gives true), and 203's address
        ' has no bt row, which yields false and an empty name; live echoes each mouse row's third
        ' column.
        Assert.Equal(
            "{""t"":""devices"",""live"":[true,false,true],""linked"":[false,true,false],""names"":[""BLE"",""Both"",""""]," &
            """resolve"":[""HID\\BLEPEN\\1 | 112233445566"",""BTHENUM\\X\\DEV_AAAAAAAAAAAA&0&001122334455_C00000000 | 001122334455"","" | 0A0B0C0D0E0F""]," &
            """list"":[""HID#BLEPEN#IF"",""HID#BOTH#IF"",""HID#NOID_0A0B0C0D0E0F_C#IF""]}",
            List(table))
    End Sub
End Class
