' Wraps the Windows multimedia MIDI functions in winmm.dll as classes for an input port, a plain
' output port and a stream output. Each class's Open reads the device's capabilities into Info and
' stores the device handle. Its other calls pass that handle, and Close sets it back to zero. The
' input and stream classes keep a delegate in a field and hand it to the driver as a callback.
' Driver notifications then surface as .NET events: MidiMsgArrived for incoming messages and
' MidiHdrDone for finished stream buffers. A stream buffer is prepared, queued with OutputEvents,
' and unprepared once MidiHdrDone reports it.
Imports System.Runtime.InteropServices

Module MIDIModule
    'Callback parameters
    Public Const CALLBACK_FUNCTION As Integer = &H30000

    ''' <summary>
    ''' No callback at all; the plain output Open pairs it with a zero callback argument.
    ''' </summary>
    Public Const CALLBACK_NULL As Integer = &H0

    ''' <summary>
    ''' Stream event type codes, which the stream format keeps in the top byte of an event's Message
    ''' value.
    ''' </summary>
    Public Const MEVT_SHORTMSG As Integer = &H0

    Public Const MEVT_TEMPO As Integer = &H1

    Public Const MEVT_NOP As Integer = &H2

    ''' <summary>
    ''' Codes the driver passes to an output callback; only MOM_DONE leads to an event in the stream
    ''' class.
    ''' </summary>
    Public Const MOM_OPEN As Integer = &H3C7

    Public Const MOM_CLOSE As Integer = &H3C8

    Public Const MOM_DONE As Integer = &H3C9

    Public Const MHDR_DONE As Integer = &H1     'indicates that the buffer is done.
    Public Const MHDR_PREPARED As Integer = &H2  'Indicates that the buffer has been prepared for output
    Public Const MHDR_INQUEUE As Integer = &H4     'Indicates that the buffer is queued for playback
    Public Const MHDR_ISSTRM As Integer = &H8     'Indicates that the buffer is a stream buffer


    'Win32 API Declarations
    Public Class API
        ''' <summary>
        ''' Auto picks the ANSI or Unicode entry point to match CharSet.Auto on the capability
        ''' structures, so Label is marshaled with the width the function expects.
        ''' </summary>
        Public Declare Auto Function midiInGetNumDevs Lib "winmm.dll" Alias "midiInGetNumDevs" () As Integer

        Public Declare Auto Function midiInGetDevCaps Lib "winmm.dll" Alias "midiInGetDevCaps" (ByVal DeviceID As Integer, ByRef DevCaps As MIDIINCAPS, ByVal Size As Integer) As Integer

        ''' <summary>
        ''' The delegate argument is marshaled as a function pointer, which the driver calls for as
        ''' long as the device stays open.
        ''' </summary>
        Public Declare Auto Function midiInOpen Lib "winmm.dll" Alias "midiInOpen" (ByRef DeviceHandle As Integer, ByVal DeviceID As Integer, ByVal CallbackPtr As [Delegate], ByVal Instance As Integer, ByVal CallbackFlags As Integer) As Integer

        Public Declare Auto Function midiInClose Lib "winmm.dll" Alias "midiInClose" (ByVal DeviceHandle As Integer) As Integer

        Public Declare Auto Function midiInStart Lib "winmm.dll" Alias "midiInStart" (ByVal DeviceHandle As Integer) As Integer

        Public Declare Auto Function midiInStop Lib "winmm.dll" Alias "midiInStop" (ByVal DeviceHandle As Integer) As Integer

        Public Declare Auto Function midiOutGetNumDevs Lib "winmm.dll" Alias "midiOutGetNumDevs" () As Integer

        Public Declare Auto Function midiOutGetDevCaps Lib "winmm.dll" Alias "midiOutGetDevCaps" (ByVal DeviceID As Integer, ByRef DevCaps As MIDIOUTCAPS, ByVal Size As Integer) As Integer

        Public Declare Auto Function midiOutOpen Lib "winmm.dll" Alias "midiOutOpen" (ByRef DeviceHandle As Integer, ByVal DeviceID As Integer, ByVal cbfunc As Integer, ByVal cbdata As Integer, ByVal cboptions As Integer) As Integer

        Public Declare Auto Function midiOutClose Lib "winmm.dll" Alias "midiOutClose" (ByVal DeviceHandle As Integer) As Integer

        Public Declare Auto Function midiOutShortMsg Lib "winmm.dll" Alias "midiOutShortMsg" (ByVal DeviceHandle As Integer, ByVal msg As Integer) As Integer

        ''' <summary>
        ''' DeviceID is ByRef because the native call takes a pointer to an array of device IDs, and
        ''' cMidi gives how many it holds.
        ''' </summary>
        Public Declare Auto Function midiStreamOpen Lib "winmm.dll" Alias "midiStreamOpen" (ByRef StreamHandle As Integer, ByRef DeviceID As Integer, ByVal cMidi As Integer, ByVal CallbackPtr As [Delegate], ByVal Instance As Integer, ByVal CallbackFlags As Integer) As Integer

        Public Declare Auto Function midiStreamClose Lib "winmm.dll" Alias "midiStreamClose" (ByVal StreamHandle As Integer) As Integer

        Public Declare Auto Function midiStreamOut Lib "winmm.dll" Alias "midiStreamOut" (ByVal StreamHandle As Integer, ByRef Hdr As MIDIHDR, ByVal size As Integer) As Integer

        Public Declare Auto Function midiStreamPause Lib "winmm.dll" Alias "midiStreamPause" (ByVal StreamHandle As Integer) As Integer

        Public Declare Auto Function midiStreamRestart Lib "winmm.dll" Alias "midiStreamRestart" (ByVal StreamHandle As Integer) As Integer

        Public Declare Auto Function midiStreamStop Lib "winmm.dll" Alias "midiStreamStop" (ByVal StreamHandle As Integer) As Integer

        Public Declare Auto Function midiOutPrepareHeader Lib "winmm.dll" Alias "midiOutPrepareHeader" (ByVal Handle As Integer, ByRef Hdr As MIDIHDR, ByVal Size As Integer) As Integer

        Public Declare Auto Function midiOutUnprepareHeader Lib "winmm.dll" Alias "midiOutUnprepareHeader" (ByVal Handle As Integer, ByRef Hdr As MIDIHDR, ByVal Size As Integer) As Integer

        ''' <summary>
        ''' The function writes at most TextLength characters into the StringBuilder.
        ''' </summary>
        Public Declare Auto Function midiInGetErrorText Lib "winmm.dll" Alias "midiInGetErrorText" (ByVal ErrorCode As Integer, ByVal Text As System.Text.StringBuilder, ByVal TextLength As Integer) As Integer

        Public Declare Auto Function midiOutGetErrorText Lib "winmm.dll" Alias "midiOutGetErrorText" (ByVal ErrorCode As Integer, ByVal Text As System.Text.StringBuilder, ByVal TextLength As Integer) As Integer

        ''' <summary>
        ''' Valid device IDs run from 0 to this count minus 1.
        ''' </summary>
        Public Shared Function NumInDevices() As Integer
            Return midiInGetNumDevs()
        End Function

        Public Shared Function NumOutDevices() As Integer
            Return midiOutGetNumDevs()
        End Function
    End Class

    'General MIDI Input declarations

    Public Class MidiInputPortType
        Public Info As MIDIINCAPS
        ''' <summary>
        ''' Zero means not open; Close, StopRecording and the send methods test it before calling
        ''' the driver.
        ''' </summary>
        Public DeviceHandle As Integer

        ''' <summary>
        ''' Matches the native input callback: handle, message code, instance value and two
        ''' parameters.
        ''' </summary>
        Private Delegate Sub CallbackPtr(ByVal DeviceHandle As Integer, ByVal MidiMsg As Integer, ByVal Instance As Integer, ByVal Param1 As Integer, ByVal Param2 As Integer)

        ''' <summary>
        ''' Held in a field so the delegate stays reachable while the driver still holds a pointer
        ''' to it.
        ''' </summary>
        Private CallbackProcedurePtr As CallbackPtr

        Public Sub New()
            MyBase.New()
            CallbackProcedurePtr = New CallbackPtr(AddressOf CallbackProcedure)
        End Sub

        ''' <summary>
        ''' For a data message, msg is the packed short message and timestamp is milliseconds since
        ''' StartRecording.
        ''' </summary>
        Public Event MidiMsgArrived(ByVal msg As Integer, ByVal timestamp As Integer)

        ''' <summary>
        ''' Returns the driver's result code, where zero means success; a nonzero code can be passed
        ''' to GetErrorText.
        ''' </summary>
        Public Function Open(ByVal DeviceID) As Object
            API.midiInGetDevCaps(DeviceID, Info, Marshal.SizeOf(Info))
            Return API.midiInOpen(Me.DeviceHandle, DeviceID, CallbackProcedurePtr, 0, CALLBACK_FUNCTION)
        End Function

        Public Sub Close()
            If DeviceHandle <> 0 Then
                API.midiInClose(DeviceHandle)
            End If
            DeviceHandle = 0
        End Sub

        ''' <summary>
        ''' Incoming messages reach the callback only after this call. The handle is not checked
        ''' here.
        ''' </summary>
        Public Sub StartRecording()
            API.midiInStart(DeviceHandle)
        End Sub

        Public Sub StopRecording()
            If DeviceHandle <> 0 Then
                API.midiInStop(DeviceHandle)
            End If
        End Sub

        ''' <summary>
        ''' The driver calls this, not the caller's thread, so handlers of MidiMsgArrived run there.
        ''' Every message code is forwarded as it arrives, open and close notifications included.
        ''' </summary>
        Private Sub CallbackProcedure(ByVal DeviceHandle, ByVal MidiMsg, ByVal Instance, ByVal Param1, ByVal Param2)
            RaiseEvent MidiMsgArrived(Param1, Param2)
        End Sub

        Public Function GetErrorText(ByVal ErrorCode) As Object
            ' The buffer is sized before the call and its length is passed with it, so the text is
            ' at most 128 characters.
            Dim errorText As New System.Text.StringBuilder(128)
            API.midiInGetErrorText(ErrorCode, errorText, 128)
            Return errorText.ToString()
        End Function
    End Class

    'General MIDI Output declarations and structures
    Public Class MIDIOutputPortType
        Public Info As MIDIOUTCAPS
        Public DeviceHandle As Integer

        Public Function Open(ByVal DeviceId) As Object
            API.midiOutGetDevCaps(DeviceId, Info, Marshal.SizeOf(Info))
            Return API.midiOutOpen(DeviceHandle, DeviceId, 0, 0, CALLBACK_NULL)
        End Function

        Public Sub Close()
            If DeviceHandle <> 0 Then
                API.midiOutClose(DeviceHandle)
            End If
            DeviceHandle = 0
        End Sub

        ''' <summary>
        ''' msg packs status in the low byte and two data bytes above it. For example, note-on
        ''' channel 1, key 60, velocity 100 is &amp;H90 Or (&amp;H3C &lt;&lt; 8) Or (&amp;H64
        ''' &lt;&lt; 16) = &amp;H643C90. Nothing is sent while the port is closed.
        ''' </summary>
        Public Sub SendMsg(ByVal msg)
            If DeviceHandle <> 0 Then
                API.midiOutShortMsg(DeviceHandle, msg)
            End If
        End Sub

        Public Function GetErrorText(ByVal ErrorCode) As Object
            Dim errorText As New System.Text.StringBuilder(128)
            API.midiOutGetErrorText(ErrorCode, errorText, 128)
            Return errorText.ToString()
        End Function
    End Class

    'MIDI Stream output
    Public Class MIDIOutputStreamType
        Public Info As MIDIOUTCAPS
        Public DeviceHandle As Integer

        ''' <summary>
        ''' The header is ByRef because, for MOM_DONE, the driver's first parameter is a pointer to
        ''' the finished header.
        ''' </summary>
        Private Delegate Sub CallbackPtr(ByVal DeviceHandle As Integer, ByVal MidiMsg As Integer, ByVal Instance As Integer, ByRef MHdr As MIDIHDR, ByVal Param2 As Integer)

        Private CallbackProcedurePtr As CallbackPtr

        Public Sub New()
            DeviceHandle = 0
            CallbackProcedurePtr = New CallbackPtr(AddressOf CallbackProcedure)
        End Sub

        Public Event MidiHdrDone(ByVal MhdrID As Integer)

        Public Function Open(ByVal DeviceId) As Object
            API.midiOutGetDevCaps(DeviceId, Info, Marshal.SizeOf(Info))
            ' Opens one device. A new stream starts paused, so RestartStream is needed before
            ' queued buffers play.
            Return API.midiStreamOpen(DeviceHandle, DeviceId, 1, CallbackProcedurePtr, 0, CALLBACK_FUNCTION)
        End Function

        Public Sub Close()
            If DeviceHandle <> 0 Then
                API.midiStreamClose(DeviceHandle)
            End If
            DeviceHandle = 0
        End Sub

        ''' <summary>
        ''' A header must be prepared before OutputEvents queues it; the return value is the
        ''' driver's result code.
        ''' </summary>
        Public Function PrepareHeader(ByRef data As MIDIHDR) As Object
            Return API.midiOutPrepareHeader(DeviceHandle, data, Marshal.SizeOf(data))
        End Function

        Public Function OutputEvents(ByRef data As MIDIHDR) As Object
            Return API.midiStreamOut(DeviceHandle, data, Marshal.SizeOf(data))
        End Function

        ''' <summary>
        ''' Call this only after MidiHdrDone reports the buffer, and before its memory is reused or
        ''' released.
        ''' </summary>
        Public Function UnPrepareHeader(ByRef data As MIDIHDR) As Object
            Return API.midiOutUnprepareHeader(DeviceHandle, data, Marshal.SizeOf(data))
        End Function

        Public Sub RestartStream()
            API.midiStreamRestart(DeviceHandle)
        End Sub

        ''' <summary>
        ''' Stopping returns any queued buffers as done, so MidiHdrDone can fire once for each of
        ''' them.
        ''' </summary>
        Public Sub StopStream()
            If DeviceHandle <> 0 Then
                API.midiStreamStop(DeviceHandle)
            End If
        End Sub

        ''' <summary>
        ''' Short messages go straight out on the stream handle, bypassing the queued buffers.
        ''' </summary>
        Public Sub SendMsg(ByVal msg)
            If DeviceHandle <> 0 Then
                API.midiOutShortMsg(DeviceHandle, msg)
            End If
        End Sub

        Private Sub CallbackProcedure(ByVal DeviceHandle As Integer, ByVal MidiMsg As Integer, ByVal Instance As Integer, ByRef MHdr As MIDIHDR, ByVal Param2 As Integer)
            Select Case MidiMsg
                Case MOM_OPEN
                Case MOM_DONE
                    ' MhdrID occupies the header's user-data slot, so whatever ID the caller
                    ' stored there identifies which buffer finished.
                    RaiseEvent MidiHdrDone(MHdr.MhdrID)
                Case MOM_CLOSE
            End Select
        End Sub

        Public Function GetErrorText(ByVal ErrorCode) As Object
            Dim errorText As New System.Text.StringBuilder(128)
            API.midiOutGetErrorText(ErrorCode, errorText, 128)
            Return errorText.ToString()
        End Function
    End Class

    'MIDI structures
    Public Structure THREEBYTE_MIDIEVENT
        ''' <summary>
        ''' DeltaTime is ticks since the previous event. Message holds the event type in its top
        ''' byte and the parameters in its low 24 bits.
        ''' </summary>
        Dim DeltaTime As Integer
        Dim StreamID As Integer
        Dim Message As Integer
    End Structure

    Public Structure MIDIHDR
        ''' <summary>
        ''' The field order follows the native header layout, since the header is passed to the
        ''' driver by reference. DataPtr points at the event buffer, and BufferLength and
        ''' BytesRecorded give its size and the bytes actually used.
        ''' </summary>
        Dim DataPtr As IntPtr
        Dim BufferLength As Integer
        Dim BytesRecorded As Integer
        Dim MhdrID As Integer
        Dim Flags As Integer
        Dim Reserved1 As Integer
        Dim Reserved2 As Integer
        ''' <summary>
        ''' The driver sets this to the buffer offset of the event that triggered a callback.
        ''' </summary>
        Dim CallbackOffset As Integer
        Dim Reserved3a As Integer
        Dim Reserved3b As Integer
        Dim Reserved3c As Integer
        Dim Reserved3d As Integer
    End Structure

    ''' <summary>
    ''' Label is an inline 32-character string, and Marshal.SizeOf of this layout is the Size passed
    ''' to the capability calls.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure MIDIINCAPS
        Dim ManufacturerID As Short
        Dim ProductID As Short
        Dim DriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=32)> Dim Label As String
        Dim Support As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure MIDIOUTCAPS
        Dim ManufacturerID As Short
        Dim ProductID As Short
        Dim DriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=32)> Dim Label As String
        ''' <summary>
        ''' Output-only capability fields that follow Label in the native structure.
        ''' </summary>
        Dim Technology As Short
        Dim Voices As Short
        Dim Notes As Short
        Dim ChannelMask As Short
        Dim Support As Integer
    End Structure
End Module
