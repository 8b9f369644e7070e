' One test a job, through Form1 shown and its buttons clicked, on the winmm.dll stand-in.
<Collection("MIDI")>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own form, and Dispose closes it,
    ''' which runs FormClosing and releases any open port.
    ''' </summary>
    Private ReadOnly MainForm As New Form1

    Public Sub New()
        ' Showing runs Load, which fills the port lists, and creates the window handle BeginInvoke
        ' needs.
        MainForm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MainForm.Close()
    End Sub

    ' Runs the form's messages until the log holds count lines, for five seconds at most.
    Private Function WaitForLog(ByVal count As Integer) As String()
        Dim limit = Date.Now.AddSeconds(5)
        ' Logged lines arrive through BeginInvoke onto this thread, so they appear only while
        ' messages are pumped; at the limit the lines so far are returned for the asserts to
        ' judge.
        Do While MainForm.LogList.Items.Count < count AndAlso Date.Now < limit
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return MainForm.LogList.Items.Cast(Of String)().ToArray()
    End Function

    Private Sub OpenInput()
        ' The tests rely on what goes out on output 0 reaching input 0.
        MainForm.InPortList.SelectedIndex = 0
        MainForm.OutPortList.SelectedIndex = 0
        MainForm.InButton.PerformClick()
        Assert.Equal("Close input", MainForm.InButton.Text)
    End Sub

    Private Shared Function Timestamp(ByVal line As String) As Integer
        ' The number before the first space: "12 ms  3C90" gives 12.
        Return CInt(line.Split(" "c)(0))
    End Function

    <Fact>
    Public Sub ListsThePorts()
        Assert.Contains("stand-in", MainForm.InPortList.Items(0).ToString())
        Assert.Contains("stand-in", MainForm.OutPortList.Items(0).ToString())
        ' Nothing is selected at first, which HarmlessMistakesAreLogged relies on.
        Assert.Equal(-1, MainForm.InPortList.SelectedIndex)
    End Sub

    <Fact>
    Public Sub MonitorsWhatIsSent()
        OpenInput()
        MainForm.MsgText.Text = "643C90 3C90"
        MainForm.SendButton.PerformClick()
        Dim log = WaitForLog(2)
        Assert.Equal(2, log.Length)
        Assert.Matches("^\d+ ms  643C90$", log(0))
        Assert.Matches("^\d+ ms  3C90$", log(1))
    End Sub

    <Fact>
    Public Sub PlaysAStream()
        OpenInput()
        MainForm.TempoBox.Value = 600
        MainForm.MsgText.Text = "643C90 3C90"
        MainForm.PlayButton.PerformClick()
        Dim log = WaitForLog(3)
        Assert.Matches("^\d+ ms  643C90$", log(0))
        Assert.Matches("^\d+ ms  3C90$", log(1))
        ' At 600 the two messages are about 100 ms apart; the range leaves room for timer jitter.
        Assert.InRange(Timestamp(log(1)) - Timestamp(log(0)), 50, 250)
        Assert.Matches("^buffer \d+ done$", log(2))
        ' Sent while a slow stream plays: it goes at once through the stream.
        MainForm.TempoBox.Value = 120
        MainForm.PlayButton.PerformClick()
        MainForm.MsgText.Text = "7F3C90"
        MainForm.SendButton.PerformClick()
        log = WaitForLog(6)
        ' At 120 the first queued event waits 500 ms, so the message sent directly arrives first;
        ' only each line's last word is compared.
        Assert.Equal({"7F3C90", "643C90", "3C90", "done"}, log.Skip(3).Select(Function(line) line.Split(" "c).Last))
        MainForm.PlayButton.PerformClick()
        ' The first click plays 7F3C90 anew and the second stops it; the text stays Stop because
        ' the done notice waits until WaitForLog pumps messages.
        MainForm.PlayButton.PerformClick()
        Assert.Equal("Stop", MainForm.PlayButton.Text)
        log = WaitForLog(8)
        Assert.Matches("^buffer \d+ done$", log.Last)
        Assert.Equal("Play", MainForm.PlayButton.Text)
    End Sub

    <Fact>
    Public Sub HarmlessMistakesAreLogged()
        MainForm.InButton.PerformClick()
        ' Clicking with no port selected logs the open error and leaves the button unchanged.
        Assert.Equal(MIDIModuleTests.NoSuchDevice, WaitForLog(1)(0))
        Assert.Equal("Open input", MainForm.InButton.Text)
        OpenInput()
        ' Empty text logs the prompt and sends nothing, as the final count of three confirms.
        MainForm.SendButton.PerformClick()
        MainForm.MsgText.Text = "3C90"
        MainForm.SendButton.PerformClick()
        Dim log = WaitForLog(3)
        Assert.StartsWith("Type one or more messages", log(1))
        Assert.Matches("^\d+ ms  3C90$", log(2))
        Assert.Equal(3, log.Length)
    End Sub
End Class
