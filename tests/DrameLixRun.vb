Imports System.Collections.Concurrent
Imports System.Text

''' <summary>
''' DrameLix.exe started under mono as its users start it, with its own device table (STUB_DEVICES)
''' and input file (STUB_INPUT) in a temporary folder; its stdout is read line by line.
''' </summary>
Public NotInheritable Class DrameLixRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "dramelix-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Program As Process
    Private ReadOnly _lines As New BlockingCollection(Of String)()
    Private ReadOnly _errors As New StringBuilder()

    ''' <param name="withInput">False leaves STUB_INPUT unset, so the stand-in refuses registration.</param>
    Public Sub New(table As String, args As String, Optional withInput As Boolean = True)
        Directory.CreateDirectory(Folder)
        WriteTable(table)
        Dim start As New ProcessStartInfo("mono", """" & GetType(DrameLix.BluetoothPad).Assembly.Location & """ " & args)
        start.UseShellExecute = False
        start.RedirectStandardInput = True
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        start.StandardOutputEncoding = New UTF8Encoding(False)
        start.EnvironmentVariables("STUB_DEVICES") = Path.Combine(Folder, "devices.txt")
        start.EnvironmentVariables.Remove("STUB_INPUT")
        If withInput Then
            File.WriteAllText(InputPath, "")
            start.EnvironmentVariables("STUB_INPUT") = InputPath
        End If
        Program = New Process With {.StartInfo = start}
        AddHandler Program.OutputDataReceived,
            Sub(sender, e)
                If e.Data Is Nothing Then _lines.CompleteAdding() Else _lines.Add(e.Data)
            End Sub
        AddHandler Program.ErrorDataReceived,
            Sub(sender, e)
                SyncLock _errors
                    _errors.AppendLine(e.Data)
                End SyncLock
            End Sub
        Program.Start()
        Program.BeginOutputReadLine()
        Program.BeginErrorReadLine()
    End Sub

    Private ReadOnly Property InputPath As String
        Get
            Return Path.Combine(Folder, "input.txt")
        End Get
    End Property

    ''' <summary>Replaces the device table in one step, so that no call reads half of it.</summary>
    Public Sub WriteTable(table As String)
        Dim target = Path.Combine(Folder, "devices.txt")
        File.WriteAllText(target & ".new", table)
        If File.Exists(target) Then File.Replace(target & ".new", target, Nothing) Else File.Move(target & ".new", target)
    End Sub

    ''' <summary>Appends lines to the input file, which the stand-in follows like tail -f.</summary>
    Public Sub Input(ParamArray lines As String())
        File.AppendAllText(InputPath, String.Join(vbLf, lines) & vbLf)
    End Sub

    Public Sub Send(command As String)
        Program.StandardInput.Write(command & vbLf)
        Program.StandardInput.Flush()
    End Sub

    ''' <summary>The next stdout line, or Nothing when none comes within the time or stdout ends.</summary>
    Public Function NextLine(Optional seconds As Integer = 20) As String
        Dim line As String = Nothing
        _lines.TryTake(line, seconds * 1000)
        Return line
    End Function

    ''' <summary>Waits for the program to end by itself and checks its exit code 0.</summary>
    Public Sub ExpectExit(Optional seconds As Integer = 20)
        Assert.True(Program.WaitForExit(seconds * 1000), "still running")
        Program.WaitForExit()
        Assert.Equal(0, Program.ExitCode)
    End Sub

    Public ReadOnly Property Errors As String
        Get
            SyncLock _errors
                Return _errors.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not Program.HasExited Then Program.Kill()
            Program.WaitForExit()
        Catch
        End Try
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub
End Class
