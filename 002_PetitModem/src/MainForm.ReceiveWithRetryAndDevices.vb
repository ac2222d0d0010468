' Receives a file over audio with retransmission requests, and also holds the level meter, the
' sound-device menus and the waveIn/waveOut interop types. StartReceiveWithRetry resets the shared
' StateHolder, opens recording and playback at the modulation pair for the chosen mode, and puts
' the form into ReceiveWithRetry mode. ProcessReceiveWithRetry is then called repeatedly and moves
' through submode: send a request for missing packets, wait for playback to finish, drop 100 ms of
' recording, and read data packets until the last requested one arrives or 10 seconds pass, then
' request again. When stopflag is set it closes the audio and offers to save the received bytes.
Imports System.Runtime.InteropServices

Partial Public Class MainForm

    Private Sub StartReceiveWithRetry()
        'フィールド初期化
        states = New StateHolder
        states.starttime = DateTime.Now
        states.filename = Nothing
        states.filesize = -1
        states.crcdef = &HFFFFUS
        states.receivebytes = 0
        states.filecontents.Clear()
        states.protocolbuf.Clear()


        ' Each mode listens on its forward modulation and answers on a slower return channel. The
        ' return channel is 75 bps in every case except V.21, where both directions are 300 bps on
        ' the two distinct FSK settings. Any other mode value throws before any audio is opened.
        Select Case GetITUTMode()
            Case ITUTStandardType.V21_300bps
                InitRecord(Handle, ModulationType.FSK300bps_1080Hz, Nothing)
                InitPlay(Handle, ModulationType.FSK300bps_1750Hz, Nothing)
            Case ITUTStandardType.V23_600bps
                InitRecord(Handle, ModulationType.FSK600bps, Nothing)
                InitPlay(Handle, ModulationType.FSK75bps, Nothing)
            Case ITUTStandardType.V23_1200bps
                InitRecord(Handle, ModulationType.FSK1200bps, Nothing)
                InitPlay(Handle, ModulationType.FSK75bps, Nothing)
            Case ITUTStandardType.V26_2400bps
                InitRecord(Handle, ModulationType.PSK2400bps, Nothing)
                InitPlay(Handle, ModulationType.FSK75bps, Nothing)
            Case ITUTStandardType.Vxx_75bps
                InitRecord(Handle, ModulationType.FSK75bps, Nothing)
                InitPlay(Handle, ModulationType.FSK75bps, Nothing)
            Case Else
                Throw New Exception
        End Select

        EnableButtons(False)
        StopButton.Enabled = True

        stopflag = False
        mode = RunModeType.ReceiveWithRetry
        UseWaitCursor = True
        UpdateProgress(states)
        ' Submode 0 makes the first call send a request at once, rather than wait for data.
        submode = 0
        Text = Application.ProductName + " Receive w/ ARQ"
        Timer1.Start()
    End Sub

    Private Sub ProcessReceiveWithRetry()
        Dim i As Integer
        Dim reqpackets As List(Of Integer)
        Dim lastreqpacket As Integer
        Dim prevpacket As Integer

        ' Submodes run in the order 0, 3, 4, 1, then back to 0. Submode 2 is entered only after
        ' the final request has been queued with receivefin set.
        Select Case submode
            Case 0 'send new request
                ' Nothing new is queued while the previous request is still playing, so requests
                ' never overlap in the play buffer.
                If IsPlayBufferEmpty() = False Then Exit Select

                reqpackets = New List(Of Integer)
                lastreqpacket = -1

                ' While the header is unknown, packet 0 is asked for in all five slots.
                ' lastreqpacket is 0, so the reply to packet 0 ends the wait in submode 1.
                If states.filesize < 0 Then
                    reqpackets.Add(&H0)
                    reqpackets.Add(&H0)
                    reqpackets.Add(&H0)
                    reqpackets.Add(&H0)
                    reqpackets.Add(&H0)
                    lastreqpacket = &H0
                Else

                    ' Collects up to five missing packets, from the lowest index upward. A packet
                    ' counts as missing when it has no entry or an entry of False. lastreqpacket
                    ' ends as the highest index requested, e.g. missing 3, 7, 9 gives 9.
                    For i = 0 To states.maxpacketsnum

                        If states.packets.ContainsKey(i) = False OrElse _
                            states.packets(i) = False Then

                            reqpackets.Add(i)
                            lastreqpacket = i
                        End If

                        If reqpackets.Count >= 5 Then Exit For
                    Next

                    ' With nothing missing, the request names the index one past the last packet.
                    If reqpackets.Count = 0 Then
                        reqpackets.Add(states.maxpacketsnum + 1)
                    End If
                End If

                ' A request always carries exactly five entries, and unused slots are filled with
                ' &HFEFF. For example, missing 3 and 7 gives 3, 7, &HFEFF, &HFEFF, &HFEFF.
                Do While reqpackets.Count < 5
                    reqpackets.Add(&HFEFF)
                Loop

                ' Submode 1 compares each received packet index with this value to know the batch
                ' is complete.
                states.lastreqpacket = lastreqpacket

                SetPlayTone(2)
                SetPlayBytes(CreateRequestPacket(reqpackets.ToArray, states.snd_headersize))
                submode = 3
                timer = DateTime.Now

                ' After the whole file is in, two zero bytes follow the last request. Submode 2
                ' then stops the session once playback drains, instead of waiting for more data.
                If states.receivefin = True Then
                    SetPlayBytes(New Byte() {&H0})
                    SetPlayBytes(New Byte() {&H0})
                    submode = 2
                End If

            Case 3
                If IsPlayBufferEmpty() = False Then Exit Select

                timer = DateTime.Now
                submode = 4

            Case 4
                'Kick Data Packet
                If DateTime.Now.Subtract(timer).TotalMilliseconds > 100 Then
                    GetRecordBytes()
                    states.protocolbuf.Clear()
                    submode = 1
                    timer = DateTime.Now
                End If

            Case 1
                prevpacket = -1
                ' The timer is reset on every good packet, so the 10-second limit counts silence
                ' or unreadable data since the last useful packet, not since the request.
                If IsRecordBufferEmpty() Then
                    If DateTime.Now.Subtract(timer).TotalSeconds > 10 Then

                        submode = 0
                    End If

                Else
                    ' Until the header is parsed, the start time keeps moving to the latest
                    ' arrival, so elapsed time is measured from the first data actually received.
                    If states.filesize < 0 Then
                        states.starttime = DateTime.Now
                    End If

                    Dim packet As Byte() = GetRecordBytes()

                    ' A read that returns no bytes while the buffer reported data ends the
                    ' session.
                    If packet.Length = 0 Then stopflag = True

                    ' A return value of 0 or more is taken as a decoded packet index, and -1 (the
                    ' default here) as no packet.
                    prevpacket = AnalyzeDataPacket(packet, states.rcv_framesize, states)
                End If

                If prevpacket = states.lastreqpacket Then
                    submode = 0

                ElseIf prevpacket >= 0 Then
                    timer = DateTime.Now
                Else
                    If DateTime.Now.Subtract(timer).TotalSeconds > 10 Then
                        submode = 0
                    End If
                End If

            Case 2
                If IsPlayBufferEmpty() = False Then Exit Select
                stopflag = True
        End Select

        UpdateProgress(states)

        If stopflag Then
            StopRecord()
            StopPlay()

            ' A file with any received bytes is offered for saving. An incomplete transfer gets
            ' ".partial" added to the suggested name, for example "a.txt" becomes "a.txt.partial".
            ' FileMode.Create replaces an existing file of the chosen name.
            If states.receivebytes > 0 Then
                If states.receivefin Then
                    SaveFileDialog1.FileName = states.filename
                Else
                    SaveFileDialog1.FileName = states.filename & ".partial"
                End If
                SaveFileDialog1.Filter = "All Files(*.*)|*.*"
                SaveFileDialog1.OverwritePrompt = True

                If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                    Using fs As New System.IO.FileStream(SaveFileDialog1.FileName, System.IO.FileMode.Create)
                        fs.Write(states.filecontents.ToArray, 0, states.filecontents.Count)
                    End Using
                End If
            Else
                ' The error is shown only when nothing was received and the transfer did not
                ' finish.
                If Not states.receivefin Then
                    MessageBox.Show("Cannot Receive File Information", "Error")
                End If
            End If

            mode = RunModeType.Idle
            EnableButtons(True)
            StopButton.Enabled = False
            UseWaitCursor = False
            Text = Application.ProductName
        End If
    End Sub

#Region "Level Meter"

    ''' <summary>
    ''' The meter is logarithmic at 32 pixels per halving of wi_level: p = (log2(wi_level) + 8) *
    ''' 32. A level of 1 gives 256, 0.5 gives 224, and 1/256 gives 0. The red mark at 240 is about
    ''' 0.707, and the yellow mark at 96 is 1/32.
    ''' </summary>
    Private Sub DrawLevelMeter()
        'Logarithmic
        Dim p As Single
        p = CSng(((Math.Log(wi_level, 2) + 8) * 256) / 8)

        Using g As Graphics = Graphics.FromImage(levelmeter)
            g.Clear(Color.Black)
            g.FillRectangle(Brushes.Red, 0, 0, p, levelmeter.Height)
            g.DrawLine(Pens.Red, 240, 0, 240, levelmeter.Height)
            g.DrawLine(Pens.Yellow, 96, 0, 96, levelmeter.Height)
        End Using

        PictureBoxLevelMeter.Invalidate()
    End Sub

#End Region

    ''' <summary>
    ''' Both device submenus are emptied and given one blank item each, so they still have a
    ''' drop-down to open. Their real lists are built in their own DropDownOpening handlers.
    ''' </summary>
    Private Sub SettingsToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingsToolStripMenuItem.DropDownOpening
        InputDeviceToolStripMenuItem.DropDownItems.Clear()
        InputDeviceToolStripMenuItem.DropDownItems.Add(New ToolStripMenuItem(""))
        OutputDeviceToolStripMenuItem.DropDownItems.Clear()
        OutputDeviceToolStripMenuItem.DropDownItems.Add(New ToolStripMenuItem(""))
    End Sub

    Private Sub InputDeviceToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputDeviceToolStripMenuItem.DropDownOpening
        ' If the device count call throws, num stays 0 and the menu lists only the wave mapper.
        Dim num As Integer = 0
        Try
            num = waveInGetNumDevs()
        Catch ex As Exception

        End Try

        ' The list is rebuilt on every open. Click handlers are attached only to the new items,
        ' and the old items are dropped with the cleared collection.
        InputDeviceToolStripMenuItem.DropDownItems.Clear()

        ' WAVE_MAPPER is listed first, followed by device ids 0 through num - 1.
        Dim devs As New List(Of Integer)
        devs.Add(WAVE_MAPPER)
        For i As Integer = 0 To num - 1
            devs.Add(i)
        Next

        For Each devid As Integer In devs
            Dim caps As New WAVEINCAPS
            ' The result of the capabilities call is not checked. The item text is whatever name
            ' ends up in caps.
            waveInGetDevCaps(devid, caps, Marshal.SizeOf(caps))

            Dim mi As New ToolStripMenuItem
            mi.Text = caps.szPname
            ' Tag carries the device id that the click handler reads back.
            mi.Tag = devid
            If devid = InputDeviceID Then
                mi.Checked = True
            End If
            AddHandler mi.Click, AddressOf InputDeviceToolStripMenuItem_Click
            InputDeviceToolStripMenuItem.DropDownItems.Add(mi)
        Next

    End Sub

    Private Sub InputDeviceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The chosen id is stored, and then every item's check mark is recomputed, so exactly the
        ' items whose Tag equals the new id are checked.
        InputDeviceID = CInt(CType(sender, ToolStripMenuItem).Tag)

        For i As Integer = 0 To InputDeviceToolStripMenuItem.DropDownItems.Count - 1
            Dim mi As ToolStripMenuItem = CType(InputDeviceToolStripMenuItem.DropDownItems(i), ToolStripMenuItem)
            mi.Checked = (CInt(mi.Tag) = InputDeviceID)
        Next
    End Sub

    Private Sub OutputDeviceToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles OutputDeviceToolStripMenuItem.DropDownOpening
        ' Mirrors the input menu: a failed count leaves only the wave mapper in the list.
        Dim num As Integer = 0
        Try
            num = waveOutGetNumDevs()
        Catch ex As Exception

        End Try

        ' Rebuilt on each open, like the input list, with WAVE_MAPPER first and then ids 0 through
        ' num - 1.
        OutputDeviceToolStripMenuItem.DropDownItems.Clear()

        Dim devs As New List(Of Integer)
        devs.Add(WAVE_MAPPER)
        For i As Integer = 0 To num - 1
            devs.Add(i)
        Next

        For Each devid As Integer In devs
            Dim caps As New WAVEOUTCAPS
            waveOutGetDevCaps(devid, caps, Marshal.SizeOf(caps))

            Dim mi As New ToolStripMenuItem
            mi.Text = caps.szPname
            mi.Tag = devid
            If devid = OutputDeviceID Then
                mi.Checked = True
            End If
            AddHandler mi.Click, AddressOf OutputDeviceToolStripMenuItem_Click
            OutputDeviceToolStripMenuItem.DropDownItems.Add(mi)
        Next
    End Sub

    Private Sub OutputDeviceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Updates OutputDeviceID and moves the check mark to the matching item.
        OutputDeviceID = CInt(CType(sender, ToolStripMenuItem).Tag)

        For i As Integer = 0 To OutputDeviceToolStripMenuItem.DropDownItems.Count - 1
            Dim mi As ToolStripMenuItem = CType(OutputDeviceToolStripMenuItem.DropDownItems(i), ToolStripMenuItem)
            mi.Checked = (CInt(mi.Tag) = OutputDeviceID)
        Next
    End Sub

#Region "Win32 API Library"

    Public Structure WAVEFORMATEX
        Public wFormatTag As UShort
        Public nChannels As UShort
        Public nSamplesPerSec As UInteger
        Public nAvgBytesPerSec As UInteger
        Public nBlockAlign As UShort
        Public wBitsPerSample As UShort
        Public cbSize As UShort

        ''' <summary>
        ''' Fills the derived fields from the channel count, bit depth and rate. For example, 1
        ''' channel at 16 bits gives nBlockAlign 2, and at 44100 samples per second nAvgBytesPerSec
        ''' is 88200. The bit depth is divided by 8 as an integer, so depths must be whole bytes.
        ''' </summary>
        Public Sub SetAutoParams()
            nBlockAlign = CUShort(nChannels * (wBitsPerSample \ 8))
            nAvgBytesPerSec = nBlockAlign * nSamplesPerSec
            cbSize = CUShort(Marshal.SizeOf(Me))
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Class WAVEHDR
        Public lpData As IntPtr
        Public dwBufferLength As UInteger
        Public dwBytesRecorded As UInteger
        Public dwUser As IntPtr
        Public dwFlags As WaveHdrFlags
        Public dwLoops As UInteger
        Public lpNext As IntPtr
        Public reserved As UIntPtr
    End Class

    Public Enum MMRESULT As Integer
        MMSYSERR_NOERROR = 0
        MMSYSERR_ERROR = 1
        MMSYSERR_BADDEVICEID = 2
        MMSYSERR_NOTENABLED = 3
        MMSYSERR_ALLOCATED = 4
        MMSYSERR_INVALHANDLE = 5
        MMSYSERR_NODRIVER = 6
        MMSYSERR_NOMEM = 7
        MMSYSERR_NOTSUPPORTED = 8
        MMSYSERR_BADERRNUM = 9
        MMSYSERR_INVALFLAG = 10
        MMSYSERR_INVALPARAM = 11
        MMSYSERR_HANDLEBUSY = 12
        MMSYSERR_INVALIDALIAS = 13
        MMSYSERR_BADDB = 14
        MMSYSERR_KEYNOTFOUND = 15
        MMSYSERR_READERROR = 16
        MMSYSERR_WRITEERROR = 17
        MMSYSERR_DELETEERROR = 18
        MMSYSERR_VALNOTFOUND = 19
        MMSYSERR_NODRIVERCB = 20
        WAVERR_BADFORMAT = 32
        WAVERR_STILLPLAYING = 33
        WAVERR_UNPREPARED = 34
    End Enum

    Public Enum MMTIME_TYPE As UInteger
        TIME_MS = 1
        TIME_SAMPLES = 2
        TIME_BYTES = 4
    End Enum

    ''' <summary>
    ''' A union: wType at offset 0 selects which of the overlapping fields starting at offset 4
    ''' holds the time.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Public Structure MmTime
        <FieldOffset(0)> Public wType As MMTIME_TYPE
        <FieldOffset(4)> Public ms As UInteger
        <FieldOffset(4)> Public sample As UInteger
        <FieldOffset(4)> Public cb As UInteger
        <FieldOffset(4)> Public ticks As UInteger
        <FieldOffset(4)> Public smtpeHour As Byte
        <FieldOffset(5)> Public smpteMin As Byte
        <FieldOffset(6)> Public smpteSec As Byte
        <FieldOffset(7)> Public smpteFrame As Byte
        <FieldOffset(8)> Public smpteFps As Byte
        <FieldOffset(9)> Public smpteDummy As Byte
        <FieldOffset(10)> Public smptePad0 As Byte
        <FieldOffset(11)> Public smptePad1 As Byte
        <FieldOffset(4)> Public midiSongPtrPos As UInteger
    End Structure

    Public Structure WAVEINCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        ''' <summary>
        ''' The device name is marshalled as a fixed 32-character inline buffer, which matches the
        ''' native layout.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public szPname As String
        Public dwFormats As Integer
        Public wChannels As Short
        Public wReserved As Short
    End Structure

    Public Structure WAVEOUTCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public szPname As String
        Public dwFormats As Integer
        Public wChannels As Short
        Public wReserved As Short
        Public dwSupport As Integer
    End Structure

    Public Enum WAVE_FORMAT As UShort
        WAVE_FORMAT_UNKNOWN = 0
        WAVE_FORMAT_PCM = 1
    End Enum

    Public Enum WIMMessages As UInteger
        WIM_DATA = &H3C0
        WIM_OPEN = &H3BE
        WIM_CLOSE = &H3BF
    End Enum

    <Flags()> _
    Public Enum WaveHdrFlags As UInteger
        WHDR_DONE = 1
        WHDR_PREPARED = 2
        WHDR_BEGINLOOP = 4
        WHDR_ENDLOOP = 8
        WHDR_INQUEUE = 16
    End Enum

    <Flags()> _
    Public Enum WaveInOutOpenFlags As UInteger
        CALLBACK_NULL = 0
        CALLBACK_FUNCTION = &H30000
        CALLBACK_EVENT = &H50000
        CALLBACK_WINDOW = &H10000
        CALLBACK_THREAD = &H20000
        WAVE_FORMAT_QUERY = 1
        WAVE_MAPPED = 4
        WAVE_FORMAT_DIRECT = 8
    End Enum

    Public Delegate Sub waveInProc(ByVal hwi As IntPtr, ByVal uMsg As WIMMessages, ByVal dwInstance As UIntPtr, ByVal dwParam1 As UIntPtr, ByVal dwParam2 As UIntPtr)

#End Region

    ''' <summary>
    ''' The order of these values is the mode index used by StartReceiveWithRetry.
    ''' </summary>
    Private Enum ITUTStandardType As Integer
        V21_300bps = 0
        V23_600bps = 1
        V23_1200bps = 2
        V26_2400bps = 3
        Vxx_75bps = 4
    End Enum

    Private Enum ModulationType As Byte
        FSK75bps = 0
        FSK300bps_1080Hz = 1
        FSK300bps_1750Hz = 2
        FSK600bps = 3
        FSK1200bps = 4
        PSK2400bps = 5
    End Enum

    ''' <summary>
    ''' The current value is kept in mode, and the form returns to Idle when a session ends.
    ''' </summary>
    Private Enum RunModeType As Integer
        Idle = 0
        SendSimplex = 1
        SendToWAV = 2
        SendWithRetry = 3
        ReceiveSimplex = 4
        ReceiveFromWAV = 5
        ReceiveWithRetry = 6
    End Enum

    ''' <summary>
    ''' Shared state for one session, recreated by each Start method.
    ''' </summary>
    Private Class StateHolder
        '送信側変数
        Public starttime As DateTime
        Public filename As String
        Public filenamebuf As Byte()
        Public crcdef As UShort
        Public filesize As Long
        ''' <summary>
        ''' Bytes not yet parsed as a packet. Cleared at session start and after each request,
        ''' before data is read.
        ''' </summary>
        Public protocolbuf As New List(Of Byte)
        Public snd_framesize As Integer = 256
        Public snd_headersize As Integer = 4
        ''' <summary>
        ''' Frame size passed to the packet decoder for incoming data.
        ''' </summary>
        Public rcv_framesize As Integer = 256
        Public sendbytes As Integer  'Sendable bytes per baud
        Public sendwavbytes As Integer  'Sendable bytes per baud
        Public sendpacketnum As Integer
        ''' <summary>
        ''' Received file bytes in order. This is what gets written when the file is saved.
        ''' </summary>
        Public filecontents As New List(Of Byte)

        '受信側変数
        Public packets As New Dictionary(Of Integer, Boolean)
        Public receivebytes As Integer
        Public totalerrors As Integer
        Public currenterrors As Integer
        ''' <summary>
        ''' Once set, the next request is the final one and the session ends after it plays.
        ''' </summary>
        Public receivefin As Boolean = False
        ''' <summary>
        ''' Highest packet index. The missing-packet scan covers 0 through this value inclusive.
        ''' </summary>
        Public maxpacketsnum As Integer
        ''' <summary>
        ''' Highest index in the request just sent, or -1 when nothing in range was missing.
        ''' </summary>
        Public lastreqpacket As Integer
    End Class
End Class
