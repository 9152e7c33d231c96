' Runs the built VellaBex.exe under Mono in a temporary folder, drives it by rewriting
' VellaBexIni.xml as the other program does, and reads back what a user sees: the window ヘルプ
' (xwininfo, xprop), VellaBex_DebugLog.txt and whether the process ended.
Public Class HelpWindowTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder with a random name, so tests never share an ini file
    ''' or a log.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "VellaBexTest" & Guid.NewGuid().ToString("N"))
    Private proc As Process
    ''' <summary>
    ''' Starts at construction time and moves forward one second per Write, so write times keep
    ''' rising even when two writes fall within the same real second.
    ''' </summary>
    Private stamp As Date = Now

    Public Sub New()
        Dim here = Path.GetDirectoryName(GetType(HelpWindowTests).Assembly.Location)
        ' Climbs four levels from the test output folder and reuses the configuration folder's
        ' name, such as Debug, to reach the matching net48 build of the program.
        Dim build = Path.Combine(here, "..", "..", "..", "..", "src", "bin", New DirectoryInfo(here).Parent.Name, "net48")
        Directory.CreateDirectory(dir)
        ' Any log left in the build folder is skipped, so Log() sees only this run's output; the
        ' shipped VellaBexIni.xml is copied with the rest.
        For Each f In Directory.GetFiles(build).Where(Function(name) Not name.EndsWith("VellaBex_DebugLog.txt"))
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ends a program that is still running, and waits for it, before the folder is deleted.
        If proc IsNot Nothing AndAlso Not proc.HasExited Then
            proc.Kill()
            proc.WaitForExit()
        End If
        Directory.Delete(dir, True)
    End Sub

    ' Debug, Flag, Top, Left, Width, Height, Url
    Private Sub WriteIni(ParamArray values() As String)
        ' Tags are paired with values by position, so callers pass all seven. An empty string
        ' still writes the tag, empty, rather than leaving it out.
        Dim tags = {"Debug", "Flag", "Top", "Left", "Width", "Height", "Url"}
        Write("<VellaBex>" & String.Concat(tags.Select(Function(t, i) $"<{t}>{values(i)}</{t}>")) & "</VellaBex>")
    End Sub

    ' Each write gets a later write time, so the program's timer always sees a change.
    Private Sub Write(xml As String)
        Dim ini = Path.Combine(dir, "VellaBexIni.xml")
        File.WriteAllText(ini, xml)
        stamp = stamp.AddSeconds(1)
        File.SetLastWriteTime(ini, stamp)
    End Sub

    Private Sub Start()
        ' The working directory is the temporary folder, so the program reads the ini file and
        ' writes its log there.
        proc = Process.Start(New ProcessStartInfo("mono", "VellaBex.exe") With {.WorkingDirectory = dir, .UseShellExecute = False})
        Assert.True(WaitFor(Function() Window().Contains("IsViewable")), "the window ヘルプ did not open")
    End Sub

    Private Function Run(tool As String, args As String) As String
        Dim p = Process.Start(New ProcessStartInfo(tool, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Only standard output is returned to the caller.
        Dim text = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return text
    End Function

    Private Function Window() As String
        Return Run("xwininfo", "-name ヘルプ")
    End Function

    Private Shared Function Value(info As String, label As String) As Integer
        ' Takes the first number after "label:" in xwininfo output, so "Width:  500" gives 500. A
        ' missing label gives an empty match, which Val turns into 0.
        Return CInt(Val(Regex.Match(info, label & ":\s+(-?\d+)").Groups(1).Value))
    End Function

    Private Function Log() As String
        Dim file = Path.Combine(dir, "VellaBex_DebugLog.txt")
        ' The log is read as Shift_JIS so its Japanese messages compare as text. A missing log
        ' reads as "", which lets a test assert that nothing was logged.
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file, Encoding.GetEncoding("SHIFT_JIS")), "")
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim until = Now.AddSeconds(20)
        ' Polls every 100 ms until the condition holds or 20 seconds pass.
        Do Until condition() OrElse Now > until
            Threading.Thread.Sleep(100)
        Loop
        ' Checks once more, so the result reflects the final state even after the deadline.
        Return condition()
    End Function

    <Fact>
    Public Sub StartOpensTheWindowAsTheFileSaysAndStartsWatching()
        WriteIni("TRUE", "Show", "120", "140", "", "", "")
        Start()
        Dim info = Window()
        Assert.Equal(140, Value(info, "Absolute upper-left X"))
        Assert.Equal(120, Value(info, "Absolute upper-left Y"))
        Assert.Contains("Icon (16 x 16)", Run("xprop", "-name ヘルプ _NET_WM_ICON"))
        ' The log must hold exactly one line: the start message after a time stamp.
        Assert.Matches("^\[\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\]監視を開始しました。\r\n$", Log())
    End Sub

    <Fact>
    Public Sub MoveAndSizeFollowTheFileAndAnEmptyFieldKeepsTheValue()
        ' The shipped ini file sets the first window, whose height is the reference below.
        Start()
        Dim first = Window()
        WriteIni("FALSE", "Show", "100", "200", "300", "400", "")
        Assert.True(WaitFor(Function() Value(Window(), "Absolute upper-left X") = 200))
        Dim before = Window()
        Assert.Equal(100, Value(before, "Absolute upper-left Y"))
        Assert.True(Value(before, "Height") < Value(first, "Height"))
        ' Top is 50, Left and Height are empty, and Width rises from 300 to 500. X should stay
        ' 200, height should not change, and width should grow by 200.
        WriteIni("FALSE", "Show", "50", "", "500", "", "")
        Assert.True(WaitFor(Function() Value(Window(), "Absolute upper-left Y") = 50))
        Dim after = Window()
        Assert.Equal(Value(before, "Width") + 200, Value(after, "Width"))
        Assert.Equal(Value(before, "Height"), Value(after, "Height"))
        Assert.Equal(200, Value(after, "Absolute upper-left X"))
    End Sub

    <Fact>
    Public Sub HideAndShowWithTheOtherTagsMissing()
        WriteIni("FALSE", "Show", "100", "200", "", "", "")
        Start()
        ' Only Flag is given. X is still 200 after showing again, so the missing tags did not
        ' reset the position.
        Write("<VellaBex><Flag>Hide</Flag></VellaBex>")
        Assert.True(WaitFor(Function() Window().Contains("IsUnMapped")))
        Write("<VellaBex><Flag>Show</Flag></VellaBex>")
        Assert.True(WaitFor(Function() Window().Contains("IsViewable")))
        Assert.Equal(200, Value(Window(), "Absolute upper-left X"))
    End Sub

    <Fact>
    Public Sub ViewShowsTheWindowSkipsAMalformedUrlAndRefreshTriesAgain()
        WriteIni("TRUE", "Show", "", "", "", "", "")
        Start()
        WriteIni("TRUE", "Hide", "", "", "", "", "")
        Assert.True(WaitFor(Function() Window().Contains("IsUnMapped")))
        ' The malformed URL is still logged as a change attempt, and the window is shown.
        WriteIni("TRUE", "View", "", "", "", "", "not a url")
        Assert.True(WaitFor(Function() Log().Contains("URL変更実行")))
        Assert.True(WaitFor(Function() Window().Contains("IsViewable")))
        WriteIni("TRUE", "Refresh", "100", "200", "", "", "file://" & dir & "/help.html")
        Assert.True(WaitFor(Function() Value(Window(), "Absolute upper-left X") = 200))
        ' Refresh tries the URL again, so the message appears twice, and the process must still be
        ' alive.
        Assert.Equal(2, Regex.Matches(Log(), "URL変更実行").Count)
        Assert.False(proc.HasExited)
    End Sub

    <Fact>
    Public Sub ExitLogsTheEndAndEndsTheProgram()
        WriteIni("TRUE", "Show", "", "", "", "", "")
        Start()
        WriteIni("TRUE", "Exit", "", "", "", "", "")
        Assert.True(proc.WaitForExit(20000))
        Assert.EndsWith("]監視を終了しました。" & vbCrLf, Log())
    End Sub

    ' Starts with the VellaBexIni.xml that the build ships (Debug FALSE).
    <Fact>
    Public Sub DebugOtherThanTrueWritesNoLog()
        Start()
        ' Debug is FALSE here as well, so the exit writes no log file at all.
        WriteIni("FALSE", "Exit", "", "", "", "", "")
        Assert.True(proc.WaitForExit(20000))
        Assert.Equal("", Log())
    End Sub

    <Fact>
    Public Sub AFileThatIsNotWellFormedOrMissingChangesNothing()
        WriteIni("TRUE", "Show", "100", "200", "", "", "")
        Start()
        ' Without the closing tag the XML is malformed. "ret:[]" in the log shows it was read, yet
        ' the window stays shown at X 200.
        Write("<VellaBex><Flag>Hide</Flag><Left>10</Left>")
        Assert.True(WaitFor(Function() Log().Contains("ret:[]")))
        Dim info = Window()
        Assert.Contains("IsViewable", info)
        Assert.Equal(200, Value(info, "Absolute upper-left X"))
        File.Delete(Path.Combine(dir, "VellaBexIni.xml"))
        ' Gives the program time to poll while the file is absent before a new one appears.
        Threading.Thread.Sleep(1000)
        WriteIni("TRUE", "Show", "", "60", "", "", "")
        Assert.True(WaitFor(Function() Value(Window(), "Absolute upper-left X") = 60))
    End Sub
End Class
