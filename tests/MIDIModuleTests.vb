' The error paths that every job rests on, through MIDIModule's classes on the winmm.dll stand-in.
<Collection("MIDI")>
Public Class MIDIModuleTests
    ''' <summary>
    ''' Compared exactly with the text each type returns for a failed Open.
    ''' </summary>
    Friend Const NoSuchDevice As String = "Stand-in: no MIDI device has this ID"

    <Fact>
    Public Sub OpeningAMissingDeviceGivesTheCodeAndItsText()
        Dim input As New MidiInputPortType
        ' ID 5 is past the listed devices; all three types must return the same code and text.
        Dim code = input.Open(5)
        Assert.Equal(2, code)
        Assert.Equal(NoSuchDevice, input.GetErrorText(code))
        Dim output As New MIDIOutputPortType
        code = output.Open(5)
        Assert.Equal(2, code)
        Assert.Equal(NoSuchDevice, output.GetErrorText(code))
        Dim stream As New MIDIOutputStreamType
        code = stream.Open(5)
        Assert.Equal(2, code)
        Assert.Equal(NoSuchDevice, stream.GetErrorText(code))
    End Sub

    <Fact>
    Public Sub SendMsgAfterCloseReachesNothing()
        Dim arrived As New List(Of Integer)
        Dim input As New MidiInputPortType
        ' Only the message is kept, so the final comparison also checks arrival order.
        AddHandler input.MidiMsgArrived, Sub(msg, timestamp) arrived.Add(msg)
        Assert.Equal(0, input.Open(0))
        input.StartRecording()
        Dim closedPort As New MIDIOutputPortType, closedStream As New MIDIOutputStreamType
        closedPort.Open(0)
        closedPort.Close()
        closedStream.Open(0)
        closedStream.Close()
        ' The device is open again: a handle that Close left behind would reach it.
        Dim port As New MIDIOutputPortType, stream As New MIDIOutputStreamType
        port.Open(0)
        stream.Open(0)
        ' Closed objects must reach nothing even with the same device reopened; only the two open
        ' ones may arrive.
        closedPort.SendMsg(&H3C90)
        closedStream.SendMsg(&H3D90)
        port.SendMsg(&H3E90)
        stream.SendMsg(&H3F90)
        port.Close()
        stream.Close()
        input.Close()
        Assert.Equal({&H3E90, &H3F90}, arrived)
    End Sub
End Class
