''' <summary>
''' Lets the user pick MIDI input and output devices, log incoming messages, and send typed hex
''' short messages either at once or as a timed stream. ReadMessages turns the text box into packed
''' messages for both the Send and Play buttons. Stream, StreamData and StreamHeader are owned
''' together: PlayButton_Click fills and queues them, and CloseStream releases them when queuing
''' fails, when the buffer-done event arrives, or when the form closes. Input and buffer-done events
''' are forwarded with BeginInvoke before they touch controls or stream state.
''' </summary>
Public Class Form1
    Private WithEvents InPort As MidiInputPortType
    Private WithEvents Stream As MIDIOutputStreamType
    ''' <summary>
    ''' Unmanaged block holding the stream's events; the queued header points into it, so it is
    ''' freed only in CloseStream, after the header is unprepared.
    ''' </summary>
    Private StreamData As IntPtr
    ''' <summary>
    ''' Kept in a field so CloseStream unprepares the same header that was prepared and queued.
    ''' </summary>
    Private StreamHeader As MIDIHDR
    ''' <summary>
    ''' Never reset, so each queued buffer gets a new ID, which the done event reports back for the
    ''' log.
    ''' </summary>
    Private BufferCount As Integer

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Ports are listed in device-ID order, so a list's SelectedIndex is the ID later passed to
        ' Open.
        For i = 0 To API.NumInDevices() - 1
            Dim caps As New MIDIINCAPS
            API.midiInGetDevCaps(i, caps, Runtime.InteropServices.Marshal.SizeOf(caps))
            InPortList.Items.Add(caps.Label)
        Next
        For i = 0 To API.NumOutDevices() - 1
            Dim caps As New MIDIOUTCAPS
            API.midiOutGetDevCaps(i, caps, Runtime.InteropServices.Marshal.SizeOf(caps))
            OutPortList.Items.Add(caps.Label)
        Next
    End Sub

    Private Sub Log(ByVal text As String)
        LogList.Items.Add(text)
        LogList.TopIndex = LogList.Items.Count - 1
    End Sub

    ''' <summary>
    ''' The packed short messages of MsgText, or Nothing (and a line in the log) when there are
    ''' none or one is not hex.
    ''' </summary>
    Private Function ReadMessages() As List(Of Integer)
        Dim messages As New List(Of Integer)
        For Each word In MsgText.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim msg As Integer
            ' One bad word discards the whole list, so nothing is sent from a partly valid line;
            ' "643C90 3C90" gives &H643C90 and &H3C90.
            If Not Integer.TryParse(word, Globalization.NumberStyles.HexNumber, Nothing, msg) Then messages.Clear() : Exit For
            messages.Add(msg)
        Next
        If messages.Count > 0 Then Return messages
        Log("Type one or more messages in hex, such as 643C90 3C90")
        Return Nothing
    End Function

    Private Sub InButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles InButton.Click
        If InPort IsNot Nothing Then
            InPort.StopRecording()
            InPort.Close()
            InPort = Nothing
            InButton.Text = "Open input"
            Return
        End If
        Dim port As New MidiInputPortType
        ' With nothing selected the index is -1, so Open fails and only its error text is logged.
        Dim result = port.Open(InPortList.SelectedIndex)
        If result <> 0 Then
            Log(port.GetErrorText(result))
            Return
        End If
        InPort = port
        InPort.StartRecording()
        InButton.Text = "Close input"
    End Sub

    ' Raised on a driver thread: BeginInvoke hands it to the form without waiting.
    Private Sub InPort_MidiMsgArrived(ByVal msg As Integer, ByVal timestamp As Integer) Handles InPort.MidiMsgArrived
        ' Hex drops leading zeros, so &H3C90 logs as 3C90.
        BeginInvoke(New Action(Of String)(AddressOf Log), timestamp & " ms  " & Hex(msg))
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendButton.Click
        Dim messages = ReadMessages()
        If messages Is Nothing Then Return
        ' While a stream is open, messages go straight through it rather than through a separate
        ' port.
        If Stream IsNot Nothing Then
            For Each msg In messages
                Stream.SendMsg(msg)
            Next
            Return
        End If
        Dim port As New MIDIOutputPortType
        Dim result = port.Open(OutPortList.SelectedIndex)
        If result <> 0 Then
            Log(port.GetErrorText(result))
            Return
        End If
        ' Otherwise a port is opened just for this click and closed after the last message.
        For Each msg In messages
            port.SendMsg(msg)
        Next
        port.Close()
    End Sub

    Private Sub PlayButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PlayButton.Click
        ' Play doubles as Stop; cleanup is left to the done event, which calls CloseStream.
        If Stream IsNot Nothing Then
            Stream.StopStream()
            Return
        End If
        Dim messages = ReadMessages()
        If messages Is Nothing Then Return
        Dim newStream As New MIDIOutputStreamType
        Dim result = newStream.Open(OutPortList.SelectedIndex)
        If result <> 0 Then
            Log(newStream.GetErrorText(result))
            Return
        End If
        ' Stored before queuing so CloseStream can release it if preparing or queuing fails.
        Stream = newStream
        ' A tempo event, then each message a quarter note (96 ticks) after the one before.
        Dim events As New List(Of THREEBYTE_MIDIEVENT)
        ' Tempo is microseconds per quarter note: 600 gives 60000000 \ 600 = 100000, so messages
        ' come 100 ms apart; 120 gives 500 ms.
        events.Add(New THREEBYTE_MIDIEVENT With {.Message = MEVT_TEMPO << 24 Or 60000000 \ TempoBox.Value})
        For Each msg In messages
            ' The event type sits in the top byte, the packed message in the low three bytes.
            events.Add(New THREEBYTE_MIDIEVENT With {.DeltaTime = 96, .Message = MEVT_SHORTMSG << 24 Or msg})
        Next
        Dim eventSize = Runtime.InteropServices.Marshal.SizeOf(GetType(THREEBYTE_MIDIEVENT))
        ' Events are written back to back into one block; two messages give three events.
        StreamData = Runtime.InteropServices.Marshal.AllocHGlobal(eventSize * events.Count)
        For i = 0 To events.Count - 1
            Runtime.InteropServices.Marshal.StructureToPtr(events(i), StreamData + i * eventSize, False)
        Next
        BufferCount += 1
        StreamHeader = New MIDIHDR With {.DataPtr = StreamData, .BufferLength = eventSize * events.Count,
            .BytesRecorded = eventSize * events.Count, .MhdrID = BufferCount}
        result = Stream.PrepareHeader(StreamHeader)
        ' The first nonzero code ends the chain, so events are queued only on a prepared header.
        If result = 0 Then result = Stream.OutputEvents(StreamHeader)
        If result <> 0 Then
            Log(Stream.GetErrorText(result))
            CloseStream()
            Return
        End If
        ' Playback starts only after the buffer is queued.
        Stream.RestartStream()
        PlayButton.Text = "Stop"
    End Sub

    Private Sub Stream_MidiHdrDone(ByVal MhdrID As Integer) Handles Stream.MidiHdrDone
        BeginInvoke(New Action(Of Integer)(AddressOf BufferDone), MhdrID)
    End Sub

    Private Sub BufferDone(ByVal MhdrID As Integer)
        CloseStream()
        Log("buffer " & MhdrID & " done")
        PlayButton.Text = "Play"
    End Sub

    Private Sub CloseStream()
        ' Unprepare comes before freeing the memory the header points to; setting Stream to
        ' Nothing detaches its handlers and lets Play start anew.
        Stream.UnPrepareHeader(StreamHeader)
        Runtime.InteropServices.Marshal.FreeHGlobal(StreamData)
        Stream.Close()
        Stream = Nothing
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If InPort IsNot Nothing Then InPort.StopRecording() : InPort.Close()
        If Stream IsNot Nothing Then CloseStream()
    End Sub
End Class
