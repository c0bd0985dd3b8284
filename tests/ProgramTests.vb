' Runs the program as its start command does, from the run folder out/ on the X server in
' DISPLAY, on drawing files that the tests write. One class, so that the tests run one at a time.
Public Class ProgramTests
    Private Shared ReadOnly RunFolder As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../out"))
    Private Shared ReadOnly TempFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "SpiritExec64 tests")).FullName

    Private Shared Function Drawing(name As String) As String
        Dim file = Path.Combine(TempFolder, name)
        ' The content is "drawing " plus the name, so each file's size is fixed by its name: "a
        ' drawing.mdf" gives 8 + 13 = 21 bytes, and Opened reads that size back.
        IO.File.WriteAllText(file, "drawing " & name)
        Return file
    End Function

    Private Shared Function Opened(file As String, Optional openInitDlg As Boolean = True) As String
        Return $"Opened {file}: {New FileInfo(file).Length} bytes, OpenInitDlg {openInitDlg}"
    End Function

    Private Shared Function Start(command As String, arguments As String, Optional omit As String = "0") As Process
        Dim info As New ProcessStartInfo(command, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' The variable is always set, so the test runner's own environment cannot change what
        ' GetOpenOmit returns.
        info.EnvironmentVariables("MDRAF_OPEN_OMIT") = omit
        Return Process.Start(info)
    End Function

    Private Shared Function StartProgram(file As String, Optional folder As String = Nothing, Optional omit As String = "0") As Process
        folder = If(folder, RunFolder)
        ' The first argument is the path of SpiritExec64.exe, followed by the drawing path. Both
        ' are quoted because the temp folder name and some drawing names contain spaces.
        Return Start(Path.Combine(folder, "SpiritExec64"), $"""{Path.Combine(folder, "SpiritExec64.exe")}"" ""{file}""", omit)
    End Function

    ' Waits at most 30 seconds for the end of what was started, and returns all it printed.
    Private Shared Function Finish(started As Process) As String
        ' Both streams are read before waiting, so a full pipe cannot block the child and stall
        ' WaitForExit.
        Dim output = started.StandardOutput.ReadToEndAsync()
        Dim errors = started.StandardError.ReadToEndAsync()
        If Not started.WaitForExit(30000) Then started.Kill()
        ' After a timeout kill, this waits for the process to end so that ExitCode can be read.
        started.WaitForExit()
        Return output.Result & errors.Result
    End Function

    ' A long sleep under the given process name.
    Private Shared Function Park(name As String) As Process
        Dim copy = Path.Combine(TempFolder, name)
        ' The copy of /bin/sleep carries the given file name, so any lookup by process name finds
        ' it.
        IO.File.Copy("/bin/sleep", copy, True)
        Return Process.Start(copy, "60")
    End Function

    <Theory>
    <InlineData("0", True)>
    <InlineData("1", False)>
    Public Sub OpensDrawingWhileCadProgramIsNotRunning(omit As String, openInitDlg As Boolean)
        Dim file = Drawing("a drawing.mdf")
        ' When omit is "1", the test expects OpenInitDlg to read False.
        Dim program = StartProgram(file, omit:=omit)
        Assert.Contains(Opened(file, openInitDlg), Finish(program))
        Assert.Equal(0, program.ExitCode)
    End Sub

    <Fact>
    Public Sub TakesTurnsWithOtherCopies()
        ' This parked process, named SpiritExec64, stands for a copy that is already running.
        Dim other = Park("SpiritExec64")
        Try
            Dim files = {Drawing("first.mdf"), Drawing("second.mdf")}
            Dim programs = files.Select(Function(file) StartProgram(file)).ToArray()
            ' Each copy is finished one after another, in start order.
            Dim outputs = programs.Select(AddressOf Finish).ToArray()
            For i = 0 To 1
                Assert.Contains(Opened(files(i)), outputs(i))
                Assert.Equal(0, programs(i).ExitCode)
            Next
        Finally
            other.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub OpensThroughRunningCadProgramThenReportsNoHandle()
        Dim file = Drawing("running.mdf")
        ' This parked process, named MDrafSpr64, stands for a running CAD program.
        Dim cad = Park("MDrafSpr64")
        Try
            Dim program = StartProgram(file)
            Dim window = Finish(Start("timeout", "30 xdotool search --sync --onlyvisible --name ^SpiritExec64$")).Split(ChrW(10))(0)
            Finish(Start("xdotool", $"windowfocus --sync {window} key Return"))
            Dim output = Finish(program)
            Assert.NotEqual("", window)
            Assert.Contains(Opened(file), output)
            Assert.Equal(0, program.ExitCode)
        Finally
            cad.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub FailsWhenCadProgramCannotBeCreated()
        Dim folder = Directory.CreateDirectory(Path.Combine(TempFolder, "no CAD")).FullName
        ' Every file except those named MDrafWin is copied, so the automation object cannot be
        ' created from this folder.
        For Each file In Directory.GetFiles(RunFolder)
            If Not Path.GetFileName(file).StartsWith("MDrafWin") Then IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)), True)
        Next
        Dim program = StartProgram(Drawing("none.mdf"), folder)
        Dim output = Finish(program)
        Assert.NotEqual(0, program.ExitCode)
        Assert.Contains("Cannot create ActiveX component.", output)
        Assert.DoesNotContain("Opened", output)
    End Sub
End Class
