' Runs file transfers over a sound-card modem. It picks a modulation from the speed list, loads
' the file into the shared `states`, starts playback and/or recording, and then lets Timer1 move
' the transfer forward one step per tick. Each Start method sets `states`, `mode` and `stopflag`
' and only then starts the timer. Timer1_Tick calls the Process method that matches `mode`, and
' that method switches back to Idle and restores the buttons once `stopflag` (or, when receiving,
' `receivefin`) is set. Senders split `filecontents` into `snd_framesize` packets numbered from 1,
' with packet 0 as the initial packet. UpdateProgress draws one slot per packet into `bmp` inside
' PictureBox1.
Partial Public Class MainForm

    ''' <summary>
    ''' Maps ComboBoxSpeed's index (0 to 4) to a standard, so the order of the list items must match
    ''' these cases. Any other index throws, including -1 when nothing is selected, and every Start
    ''' method passes that exception on.
    ''' </summary>
    Private Function GetITUTMode() As ITUTStandardType
        Select Case Me.ComboBoxSpeed.SelectedIndex
            Case 0
                Return ITUTStandardType.V21_300bps

            Case 1
                Return ITUTStandardType.V23_600bps

            Case 2
                Return ITUTStandardType.V23_1200bps


            Case 3
                Return ITUTStandardType.V26_2400bps


            Case 4
                Return ITUTStandardType.Vxx_75bps


            Case Else
                Throw New Exception
        End Select
    End Function

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is stopped while one step runs, so a long step cannot be re-entered by the
        ' next tick. Save dialogs block inside the receive steps. The timer restarts afterwards
        ' and keeps ticking even in Idle.
        Me.Timer1.Stop()

        Select Case mode
            Case RunModeType.Idle
            Case RunModeType.SendSimplex
                Call ProcessSendSimplex()

            ' Writing to a WAV file uses the same step as a live simplex send. The two differ only
            ' in the target given to InitPlay at start.
            Case RunModeType.SendToWAV
                Call ProcessSendSimplex()

            Case RunModeType.SendWithRetry
                Call ProcessSendWithRetry()

            Case RunModeType.ReceiveSimplex
                Call ProcessReceiveSimplex()

            Case RunModeType.ReceiveFromWAV
                Call ProcessReceiveFromWAVFile()

            Case RunModeType.ReceiveWithRetry
                Call ProcessReceiveWithRetry()

        End Select

        Me.Timer1.Start()
    End Sub

    Private Sub StopButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StopButton.Click
        ' Only raises the flag. The running Process method sees it on its next tick and does the
        ' teardown. The button is disabled so it cannot be clicked again meanwhile.
        stopflag = True
        StopButton.Enabled = False
    End Sub


    ''' <summary>
    ''' All drawing coordinates come from PictureBox1.Width and Height, so the off-screen bitmap is
    ''' rebuilt at the new size. The old bitmap is disposed first.
    ''' </summary>
    Private Sub PictureBox1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.SizeChanged
        If bmp IsNot Nothing Then
            bmp.Dispose()
        End If
        bmp = New System.Drawing.Bitmap(PictureBox1.Width, PictureBox1.Height)
        PictureBox1.Image = bmp
    End Sub

    Private Sub UpdateProgress(ByVal st As StateHolder)
        ' A receive that has no file information yet has `filename` Nothing and `filesize` -1, as
        ' set by the Start receive methods. In that case the text is blanked and the bar is
        ' cleared to black.
        If st.filename Is Nothing OrElse st.filesize < 0 Then
            FileNameTextBox.Text = ""
            InfoTextBox.Text = ""

            Using gr As Graphics = Graphics.FromImage(PictureBox1.Image)
                gr.Clear(Color.Black)
            End Using
            PictureBox1.Refresh()

            DrawLevelMeter()
            Return
        End If

        FileNameTextBox.Text = st.filename & "(" & st.filesize & ")"

        Select Case mode
            Case RunModeType.Idle

            Case RunModeType.SendSimplex,
                 RunModeType.SendWithRetry
                ' Counts are in whole frames, so a short last packet counts as a full frame. For
                ' example, 1000 bytes with a 256-byte frame gives 4 packets and a total of 1024.
                ' When no time has elapsed, the Double division yields NaN or Infinity rather than
                ' throwing.
                Dim sndbytes As Integer = st.sendpacketnum * st.snd_framesize
                Dim maxbytes As Integer = st.maxpacketsnum * st.snd_framesize
                Dim speed As Double = sndbytes / DateTime.Now.Subtract(states.starttime).TotalSeconds
                Me.InfoTextBox.Text = sndbytes & "/" & maxbytes & " (" & speed.ToString("0.00") & " byte/sec)"

                Using gr As Graphics = Graphics.FromImage(bmp)
                    gr.Clear(Color.Black)

                    ' There are maxpacketsnum+1 slots because packet 0 (the initial packet) also
                    ' gets one. Multiplying before the integer division keeps every slot edge
                    ' exact. For example, with width 400 and maxpacketsnum 4, each slot is 80 px,
                    ' and sendpacketnum 2 fills green to 240.
                    Dim rect1 As New Rectangle(0, 0, (st.sendpacketnum + 1) * PictureBox1.Width \ (st.maxpacketsnum + 1), PictureBox1.Height - 2)
                    gr.FillRectangle(Brushes.Green, rect1)

                    ' Outlines the current slot in red. The width is one less than the slot so the
                    ' outline stays inside it.
                    Dim rect2 As New Rectangle(st.sendpacketnum * PictureBox1.Width \ (st.maxpacketsnum + 1), 0, (st.sendpacketnum + 1) * PictureBox1.Width \ (st.maxpacketsnum + 1) - st.sendpacketnum * PictureBox1.Width \ (st.maxpacketsnum + 1) - 1, PictureBox1.Height - 3)
                    gr.DrawRectangle(Pens.Red, rect2)
                End Using
                PictureBox1.Refresh()

                ' SendWithRetry is the only send mode that also records, and the only one that
                ' redraws the level meter here.
                If mode = RunModeType.SendWithRetry Then DrawLevelMeter()

            ' Same display as a simplex send, but without the level meter.
            Case RunModeType.SendToWAV
                Dim sndbytes As Integer = st.sendpacketnum * st.snd_framesize
                Dim maxbytes As Integer = st.maxpacketsnum * st.snd_framesize
                Dim speed As Double = sndbytes / DateTime.Now.Subtract(states.starttime).TotalSeconds
                Me.InfoTextBox.Text = sndbytes & "/" & maxbytes & " (" & speed.ToString("0.00") & " byte/sec)"

                Using gr As Graphics = Graphics.FromImage(bmp)
                    gr.Clear(Color.Black)

                    Dim rect1 As New Rectangle(0, 0, (st.sendpacketnum + 1) * PictureBox1.Width \ (st.maxpacketsnum + 1), PictureBox1.Height - 2)
                    gr.FillRectangle(Brushes.Green, rect1)

                    Dim rect2 As New Rectangle(st.sendpacketnum * PictureBox1.Width \ (st.maxpacketsnum + 1), 0, (st.sendpacketnum + 1) * PictureBox1.Width \ (st.maxpacketsnum + 1) - st.sendpacketnum * PictureBox1.Width \ (st.maxpacketsnum + 1) - 1, PictureBox1.Height - 3)
                    gr.DrawRectangle(Pens.Red, rect2)
                End Using
                PictureBox1.Refresh()

            Case RunModeType.ReceiveSimplex,
                 RunModeType.ReceiveFromWAV,
                 RunModeType.ReceiveWithRetry

                ' Receive progress uses `receivebytes` against the `filesize` announced by the
                ' sender, not frame counts.
                Me.InfoTextBox.Text = st.receivebytes & "/" & st.filesize & " (" & (st.receivebytes / DateTime.Now.Subtract(states.starttime).TotalSeconds).ToString("0.00") & " bytes/sec)"

                Using gr As Graphics = Graphics.FromImage(bmp)
                    gr.Clear(Color.Black)


                    ' Draws one slot per packet number from 0 to maxpacketsnum inclusive. A number
                    ' with a True entry in `packets` is light green, one with False is red, and
                    ' one not yet in the dictionary stays black.
                    For packetnum As Integer = 0 To st.maxpacketsnum
                        Dim rect As New Rectangle(packetnum * PictureBox1.Width \ (st.maxpacketsnum + 1), 0, (packetnum + 1) * PictureBox1.Width \ (st.maxpacketsnum + 1) - packetnum * PictureBox1.Width \ (st.maxpacketsnum + 1), PictureBox1.Height - 2)

                        If st.packets.ContainsKey(packetnum) Then
                            If st.packets(packetnum) Then
                                gr.FillRectangle(Brushes.LightGreen, rect)
                            Else
                                gr.FillRectangle(Brushes.Red, rect)
                            End If
                        Else
                            gr.FillRectangle(Brushes.Black, rect)
                        End If
                        ' The slot whose number equals st.sendpacketnum gets a yellow outline
                        ' drawn one pixel inside it.
                        If packetnum = st.sendpacketnum Then
                            Dim rect2 As New Rectangle(packetnum * PictureBox1.Width \ (st.maxpacketsnum + 1), 0, (packetnum + 1) * PictureBox1.Width \ (st.maxpacketsnum + 1) - packetnum * PictureBox1.Width \ (st.maxpacketsnum + 1) - 1, PictureBox1.Height - 3)
                            gr.DrawRectangle(Pens.Yellow, rect2)
                        End If
                    Next
                End Using
                PictureBox1.Refresh()

                DrawLevelMeter()
        End Select
    End Sub

    ''' <summary>
    ''' Builds a 256-entry lookup table for a right-shifting 16-bit CRC. ReDim crctable(255) gives
    ''' indices 0 to 255. For each byte value, eight steps shift right and XOR in the constant
    ''' whenever the bit shifted out was 1. crctable must be filled this way before any code reads
    ''' it.
    ''' </summary>
    Private Sub CalcCRCTable()
        ReDim crctable(255)

        Dim d As UInt16
        For b As UInt16 = 0 To 255
            d = b
            For i As Integer = 0 To 7
                If (d And 1) > 0 Then
                    d = (d >> 1) Xor 51181US
                Else
                    d = d >> 1
                End If
            Next
            crctable(b) = d
        Next
    End Sub

    ''' <summary>
    ''' Passing a file name skips the open dialog. Cancelling the dialog returns before any state
    ''' changes.
    ''' </summary>
    Private Sub StartSendSimplex(Optional ByVal filename As String = Nothing)
        If filename Is Nothing Then
            OpenFileDialog1.Title = "Select File To Send (Simplex Send)"
            OpenFileDialog1.Filter = "All Files (*.*)|*.*"
            OpenFileDialog1.FileName = ""
            If OpenFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return
            filename = OpenFileDialog1.FileName
        End If

        states = New StateHolder
        states.filecontents.Clear()
        states.sendbytes = 0
        states.protocolbuf.Clear()
        states.starttime = DateTime.Now


        states.sendpacketnum = 0

        ' `mode` is set here, but no tick can act on it until Timer1.Start at the end.
        mode = RunModeType.SendSimplex
        Me.UseWaitCursor = True

        ' Reads the whole file into `filecontents` in chunks. New Byte(65536) holds 65537 bytes,
        ' and each chunk is copied one byte at a time until Read returns 0.
        Using fs As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
            Dim fi As New System.IO.FileInfo(filename)
            ' This size from FileInfo is provisional. It is replaced below by the number of bytes
            ' actually read.
            states.filesize = fi.Length
            Dim tmp As Byte() = New Byte(65536) {}

            While True
                Dim readbytes As Integer = fs.Read(tmp, 0, tmp.Length)
                If readbytes = 0 Then Exit While

                For i As Integer = 0 To readbytes - 1
                    states.filecontents.Add(tmp(i))
                Next
            End While
        End Using


        ' Playback goes to the sound device through the form's handle, with no WAV file. Each
        ' standard selects one modulation.
        Select Case GetITUTMode()
            Case ITUTStandardType.V21_300bps
                InitPlay(Me.Handle, ModulationType.FSK300bps_1080Hz, Nothing)

            Case ITUTStandardType.V23_600bps
                InitPlay(Me.Handle, ModulationType.FSK600bps, Nothing)

            Case ITUTStandardType.V23_1200bps
                InitPlay(Me.Handle, ModulationType.FSK1200bps, Nothing)

            Case ITUTStandardType.V26_2400bps
                InitPlay(Me.Handle, ModulationType.PSK2400bps, Nothing)

            Case ITUTStandardType.Vxx_75bps
                InitPlay(Me.Handle, ModulationType.FSK75bps, Nothing)

            Case Else
                Throw New Exception
        End Select



        states.filename = System.IO.Path.GetFileName(filename)
        states.filesize = states.filecontents.Count
        ' Ceiling division gives the number of data packets, numbered 1 to maxpacketsnum. For
        ' example, (1000 + 255) \ 256 = 4. An empty file gives 0, and the sender then goes
        ' straight to the closing tone.
        states.maxpacketsnum = (states.filesize + states.snd_framesize - 1) \ states.snd_framesize

        stopflag = False
        ' Queues a tone ahead of the first packet, with snd_framesize as its length argument.
        SetPlayTone(states.snd_framesize)

        ' Three copies of the initial packet (number 0) are queued before any data packet.
        SetPlayBytes(CreateInitialPacket(states, states.snd_framesize, states.snd_headersize))
        SetPlayBytes(CreateInitialPacket(states, states.snd_framesize, states.snd_headersize))
        SetPlayBytes(CreateInitialPacket(states, states.snd_framesize, states.snd_headersize))

        ' The next packet is data packet 1. Packet n carries file bytes from (n-1)*snd_framesize
        ' onward.
        states.sendpacketnum += 1


        EnableButtons(False)
        Me.StopButton.Enabled = True
        stopflag = False

        Me.Text = Application.ProductName & " Send Simplex"

        Me.Timer1.Start()
    End Sub


    ''' <summary>
    ''' Queues at most one item per tick, and only when the play buffer reports empty. Numbers 1 to
    ''' maxpacketsnum send data, maxpacketsnum+1 queues a closing tone, and maxpacketsnum+2 stops
    ''' once that tone has drained. For example, with 4 packets: data 1 to 4, then the tone at 5,
    ''' then the stop at 6.
    ''' </summary>
    Private Sub ProcessSendSimplex()
        If IsPlayBufferEmpty() Then
            If states.sendpacketnum = states.maxpacketsnum + 1 Then
                SetPlayTone(states.snd_framesize)

                states.sendpacketnum += 1

            ElseIf states.sendpacketnum = states.maxpacketsnum + 2 Then
                stopflag = True

            Else
                ' The frame buffer starts zero-filled, so a short last packet is padded with
                ' zeros. For example, with 1000 bytes and 256-byte frames, packet 4 starts at 768,
                ' so readbytes becomes 232 and the last 24 bytes stay zero.
                Dim tmp(states.snd_framesize - 1) As Byte
                Dim readbytes As Integer = tmp.Length
                If readbytes + (states.sendpacketnum - 1) * states.snd_framesize > states.filesize Then readbytes = states.filesize - (states.sendpacketnum - 1) * states.snd_framesize

                For i As Integer = 0 To readbytes - 1
                    tmp(i) = states.filecontents(i + (states.sendpacketnum - 1) * states.snd_framesize)
                Next

                SetPlayBytes(CreateDataPacket(states.sendpacketnum, tmp, states.snd_framesize, states.snd_headersize, states))

                states.sendpacketnum += 1
            End If
        End If

        ' This branch is reached both at the normal end and after the Stop button. StopPlay runs
        ' at once, even if audio is still queued.
        If stopflag Then
            StopPlay()

            mode = RunModeType.Idle
            EnableButtons(True)
            Me.StopButton.Enabled = False
            Me.UseWaitCursor = False
            Me.Text = Application.ProductName
        End If

        ' Progress is drawn on every tick, including the one that ends the transfer.
        UpdateProgress(states)
    End Sub

    ''' <summary>
    ''' The output file is the input path plus the speed number and ".wav", written next to the
    ''' input.
    ''' </summary>
    Private Sub StartSendToWAVFile(Optional ByVal filename As String = Nothing)
        If filename Is Nothing Then
            OpenFileDialog1.Title = "Select File To Modulate (Save to WAV File)"
            OpenFileDialog1.Filter = "All Files (*.*)|*.*"
            OpenFileDialog1.FileName = ""
            If OpenFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return

            filename = OpenFileDialog1.FileName

            ' Val takes the leading number of the combo text. This check matches the name InitPlay
            ' uses below only when that number equals the suffix chosen there. The check runs only
            ' when the dialog was used, so a passed-in file name is overwritten without asking.
            If System.IO.File.Exists(filename & "." & Val(ComboBoxSpeed.Text) & ".wav") Then
                If MessageBox.Show("wav file exists. overwrite?", "alert", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then
                    Return
                End If
            End If
        End If

        states = New StateHolder()
        states.filecontents.Clear()
        states.sendbytes = 0
        states.protocolbuf.Clear()
        states.starttime = DateTime.Now

        states.filename = System.IO.Path.GetFileName(filename)
        states.sendpacketnum = 0
        Using fs As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
            Dim fi As New System.IO.FileInfo(filename)
            states.filesize = fi.Length
            Dim tmp As Byte() = New Byte(65536) {}

            While True
                Dim readbytes As Integer = fs.Read(tmp, 0, tmp.Length)
                If readbytes = 0 Then Exit While

                For i As Integer = 0 To readbytes - 1
                    states.filecontents.Add(tmp(i))
                Next
            End While
        End Using


        ' IntPtr.Zero plus a file path makes InitPlay write the modulated audio to that WAV file
        ' instead of the sound device.
        Select Case GetITUTMode()
            Case ITUTStandardType.V21_300bps
                InitPlay(IntPtr.Zero, ModulationType.FSK300bps_1080Hz, filename & ".300.wav")

            Case ITUTStandardType.V23_600bps
                InitPlay(IntPtr.Zero, ModulationType.FSK600bps, filename & ".600.wav")

            Case ITUTStandardType.V23_1200bps
                InitPlay(IntPtr.Zero, ModulationType.FSK1200bps, filename & ".1200.wav")

            Case ITUTStandardType.V26_2400bps
                InitPlay(IntPtr.Zero, ModulationType.PSK2400bps, filename & ".2400.wav")

            Case ITUTStandardType.Vxx_75bps
                InitPlay(IntPtr.Zero, ModulationType.FSK75bps, filename & ".75.wav")

            Case Else
                Throw New Exception
        End Select


        ' As in the simplex send, the packet count comes from the bytes actually read, and the
        ' same tone and three initial packets lead the stream.
        states.filesize = states.filecontents.Count
        states.maxpacketsnum = (states.filesize + states.snd_framesize - 1) \ states.snd_framesize

        stopflag = False
        SetPlayTone(states.snd_framesize)

        SetPlayBytes(CreateInitialPacket(states, states.snd_framesize, states.snd_headersize))
        SetPlayBytes(CreateInitialPacket(states, states.snd_framesize, states.snd_headersize))
        SetPlayBytes(CreateInitialPacket(states, states.snd_framesize, states.snd_headersize))

        states.sendpacketnum += 1


        EnableButtons(False)
        Me.StopButton.Enabled = True
        stopflag = False

        mode = RunModeType.SendToWAV
        Me.UseWaitCursor = True

        Me.Text = Application.ProductName & " Send To Wav"

        Me.Timer1.Start()
    End Sub

    ''' <summary>
    ''' Queues nothing at start. The other side's request packets decide what is sent and in what
    ''' order.
    ''' </summary>
    Private Sub StartSendWithRetry(Optional ByVal filename As String = Nothing)
        If filename Is Nothing Then
            OpenFileDialog1.Title = "Select File To Send (Send with Retry)"
            OpenFileDialog1.Filter = "All Files (*.*)|*.*"
            OpenFileDialog1.FileName = ""
            If OpenFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return
            filename = OpenFileDialog1.FileName
        End If

        states = New StateHolder()
        states.filecontents.Clear()
        states.sendbytes = 0
        states.protocolbuf.Clear()
        states.starttime = DateTime.Now

        states.filename = System.IO.Path.GetFileName(filename)
        states.sendpacketnum = 0
        Using fs As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
            Dim fi As New System.IO.FileInfo(filename)
            states.filesize = fi.Length
            Dim tmp As Byte() = New Byte(65536) {}

            While True
                Dim readbytes As Integer = fs.Read(tmp, 0, tmp.Length)
                If readbytes = 0 Then Exit While

                For i As Integer = 0 To readbytes - 1
                    states.filecontents.Add(tmp(i))
                Next
            End While
        End Using

        ' Each speed pairs an outgoing modulation with one for the recorded back channel. 300 bps
        ' sends on FSK300bps_1080Hz and listens on FSK300bps_1750Hz; every other speed listens on
        ' FSK75bps.
        Select Case GetITUTMode()
            Case ITUTStandardType.V21_300bps
                InitPlay(Me.Handle, ModulationType.FSK300bps_1080Hz, Nothing)
                InitRecord(Me.Handle, ModulationType.FSK300bps_1750Hz, Nothing)

            Case ITUTStandardType.V23_600bps
                InitPlay(Me.Handle, ModulationType.FSK600bps, Nothing)
                InitRecord(Me.Handle, ModulationType.FSK75bps, Nothing)

            Case ITUTStandardType.V23_1200bps
                InitPlay(Me.Handle, ModulationType.FSK1200bps, Nothing)
                InitRecord(Me.Handle, ModulationType.FSK75bps, Nothing)

            Case ITUTStandardType.V26_2400bps
                InitPlay(Me.Handle, ModulationType.PSK2400bps, Nothing)
                InitRecord(Me.Handle, ModulationType.FSK75bps, Nothing)

            Case ITUTStandardType.Vxx_75bps
                InitPlay(Me.Handle, ModulationType.FSK75bps, Nothing)
                InitRecord(Me.Handle, ModulationType.FSK75bps, Nothing)

            Case Else
                Throw New Exception
        End Select


        states.filesize = states.filecontents.Count
        states.maxpacketsnum = (states.filesize + states.snd_framesize - 1) \ states.snd_framesize

        stopflag = False

        EnableButtons(False)
        Me.StopButton.Enabled = True
        stopflag = False

        mode = RunModeType.SendWithRetry
        Me.UseWaitCursor = True

        Me.Text = Application.ProductName & " Send w/ ARQ"

        ' Submode 0 waits for recorded data. `packetnums` holds the requested packet numbers not
        ' yet sent and is shared across ticks.
        submode = 0
        packetnums.Clear()

        Me.Timer1.Start()
    End Sub

    ''' <summary>
    ''' A four-state machine advanced once per tick. State 0 waits for recorded input and state 2
    ''' decodes a request into `packetnums`. State 3 queues the next requested packet, and state 1
    ''' waits for playback to drain before going to 3 or back to 0. Case 2 jumps into case 3 to send
    ''' the first packet in the same tick.
    ''' </summary>
    Private Sub ProcessSendWithRetry()
        Select Case submode
            Case 0
                If IsRecordBufferEmpty() = False Then
                    timer = DateTime.Now

                    submode = 2
                End If

            Case 2
                Dim packet As Byte() = GetRecordBytes()
                ' Case 2 is reached only from submode 0, which is entered only while `packetnums`
                ' is empty. So the list holds just this request's numbers. If the request yields
                ' none, submode stays 2 and the next tick reads again.
                packetnums.AddRange(AnalyzeRequestPacket(packet, states, 5))
                If packetnums.Count = 0 Then GoTo CONTINUE_PROC

                states.protocolbuf.Clear()


                ' A short tone is queued ahead of the reply packets.
                SetPlayTone(10)

                GoTo SEND_PACKET


            Case 3
SEND_PACKET:
                states.sendpacketnum = packetnums(0)
                packetnums.RemoveAt(0)

                ' Any requested number above maxpacketsnum ends the transfer. Numbers still in
                ' `packetnums` are then dropped.
                If states.sendpacketnum > states.maxpacketsnum Then
                    stopflag = True

                    GoTo CONTINUE_PROC
                End If

                ' A request for 0 resends three initial packets, without the trailing tone that
                ' data packets get.
                If states.sendpacketnum = 0 Then
                    SetPlayBytes(CreateInitialPacket(states, states.snd_framesize, states.snd_headersize))
                    SetPlayBytes(CreateInitialPacket(states, states.snd_framesize, states.snd_headersize))
                    SetPlayBytes(CreateInitialPacket(states, states.snd_framesize, states.snd_headersize))

                    submode = 1

                    GoTo CONTINUE_PROC
                End If

                ' Slices and pads the packet exactly as the simplex send does.
                Dim tmp(states.snd_framesize - 1) As Byte
                Dim readbytes As Integer = tmp.Length
                If readbytes + (states.sendpacketnum - 1) * states.snd_framesize > states.filesize Then readbytes = states.filesize - (states.sendpacketnum - 1) * states.snd_framesize

                For i As Integer = 0 To readbytes - 1
                    tmp(i) = states.filecontents(i + (states.sendpacketnum - 1) * states.snd_framesize)
                Next

                SetPlayBytes(CreateDataPacket(states.sendpacketnum, tmp, states.snd_framesize, states.snd_headersize, states))
                ' A short tone behind the packet lets the PSK filter's tail out before playback falls
                ' silent, as the closing tone does for a simplex send.
                SetPlayTone(2)

                submode = 1

                GoTo CONTINUE_PROC


            Case 1
                ' Sends one requested packet per drained play buffer. With none left, the machine
                ' goes back to listening in submode 0.
                If IsPlayBufferEmpty() = False Then GoTo CONTINUE_PROC

                If packetnums.Count = 0 Then
                    submode = 0

                    GoTo CONTINUE_PROC
                End If

                submode = 3

                GoTo CONTINUE_PROC

        End Select


CONTINUE_PROC:


        ' Both directions are open in this mode, so both are stopped.
        If stopflag Then
            StopRecord()
            StopPlay()


            mode = RunModeType.Idle
            EnableButtons(True)
            Me.StopButton.Enabled = False
            Me.UseWaitCursor = False
            Me.Text = Application.ProductName
        End If

        UpdateProgress(states)
    End Sub

    ''' <summary>
    ''' `filename` Nothing and `filesize` -1 keep the display blank until file information arrives.
    ''' `crcdef` starts at &amp;HFFFF. `mode` and the buttons are set before GetITUTMode can throw.
    ''' </summary>
    Private Sub StartReceiveSimplex()
        EnableButtons(False)
        Me.StopButton.Enabled = True
        stopflag = False
        mode = RunModeType.ReceiveSimplex
        Me.UseWaitCursor = True

        states = New StateHolder()
        states.starttime = DateTime.Now
        states.filename = Nothing
        states.filesize = -1
        states.crcdef = &HFFFF
        states.receivebytes = 0
        states.filecontents.Clear()
        states.protocolbuf.Clear()

        Select Case GetITUTMode()
            Case ITUTStandardType.V21_300bps
                InitRecord(Me.Handle, ModulationType.FSK300bps_1080Hz, Nothing)

            Case ITUTStandardType.V23_600bps
                InitRecord(Me.Handle, ModulationType.FSK600bps, Nothing)

            Case ITUTStandardType.V23_1200bps
                InitRecord(Me.Handle, ModulationType.FSK1200bps, Nothing)

            Case ITUTStandardType.V26_2400bps
                InitRecord(Me.Handle, ModulationType.PSK2400bps, Nothing)

            Case ITUTStandardType.Vxx_75bps
                InitRecord(Me.Handle, ModulationType.FSK75bps, Nothing)

            Case Else
                Throw New Exception
        End Select

        UpdateProgress(states)

        Me.Text = Application.ProductName & " Receive Simplex"

        Timer1.Start()
    End Sub

    Private Sub ProcessReceiveSimplex()
        If IsRecordBufferEmpty() = False Then
            Dim packet As Byte() = GetRecordBytes()
            ' Unlike the WAV path, an empty read does not end a live receive.
            If packet.Length = 0 Then
                stopflag = False
            Else
                ' While no file information has arrived, the start time moves forward on each
                ' chunk, so the rate is measured from the chunk before the file information.
                If states.filesize < 0 Then
                    states.starttime = DateTime.Now
                End If

                ' The first call gets the new bytes. Later calls pass an empty array, and the loop
                ' repeats until AnalyzeDataPacket returns a negative number.
                Dim packetnum As Integer = 0
                While packetnum >= 0
                    packetnum = AnalyzeDataPacket(packet, states.rcv_framesize, states)

                    ReDim packet(-1)
                End While
            End If
        End If

        UpdateProgress(states)

        ' Ends either on Stop or when the receive reports itself finished.
        If stopflag OrElse states.receivefin Then
            StopRecord()

            ' Data is saved even if the transfer was incomplete. Nothing is saved if no bytes
            ' arrived, and the error is shown when the transfer stopped before it finished.
            If states.receivebytes > 0 Then
                If states.receivefin Then
                    SaveFileDialog1.FileName = states.filename
                Else
                    SaveFileDialog1.FileName = states.filename & ".partial"
                End If
                SaveFileDialog1.Filter = "All Files(*.*)|*.*"
                SaveFileDialog1.OverwritePrompt = True
                ' Cancelling the save dialog discards the received data; the user is not asked a
                ' second time.
                If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Using fs As New System.IO.FileStream(SaveFileDialog1.FileName, IO.FileMode.Create)
                        fs.Write(states.filecontents.ToArray, 0, states.filecontents.Count)
                    End Using
                End If
            Else
                If Not states.receivefin Then
                    MessageBox.Show("Cannot Receive File Information", "Error")
                End If
            End If

            mode = RunModeType.Idle
            EnableButtons(True)

            Me.StopButton.Enabled = False
            Me.UseWaitCursor = False
            Me.Text = Application.ProductName
        End If
    End Sub

    ''' <summary>
    ''' `states` is reset before the dialog, so cancelling leaves a fresh state while `mode` stays
    ''' as it was. Only the dialog path sets `states.filename`, and it sets it to the full WAV path.
    ''' </summary>
    Private Sub StartReceiveFromWAVFile(Optional ByVal filename As String = Nothing)
        states = New StateHolder()

        states.starttime = DateTime.Now
        states.filesize = -1
        states.crcdef = &HFFFF
        states.receivebytes = 0
        states.filecontents.Clear()
        states.protocolbuf.Clear()

        If filename Is Nothing Then
            OpenFileDialog1.Title = "Select File To Demodulate (Save from WAV File)"
            OpenFileDialog1.Filter = "WAV Files (*.wav)|*.wav|All Files (*.*)|*.*"
            OpenFileDialog1.FileName = ""
            If OpenFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return

            filename = OpenFileDialog1.FileName

            states.filename = filename


            Try
                ' Moves the current directory to the WAV file's folder. Any failure is ignored and
                ' the receive goes ahead.
                Environment.CurrentDirectory = System.IO.Path.GetDirectoryName(filename)

            Catch ex As Exception
            End Try
        End If

        ' A Nothing handle plus a file path makes InitRecord demodulate from the WAV file instead
        ' of the sound device.
        Select Case GetITUTMode()
            Case ITUTStandardType.V21_300bps
                InitRecord(Nothing, ModulationType.FSK300bps_1080Hz, filename)

            Case ITUTStandardType.V23_600bps
                InitRecord(Nothing, ModulationType.FSK600bps, filename)

            Case ITUTStandardType.V23_1200bps
                InitRecord(Nothing, ModulationType.FSK1200bps, filename)

            Case ITUTStandardType.V26_2400bps
                InitRecord(Nothing, ModulationType.PSK2400bps, filename)

            Case ITUTStandardType.Vxx_75bps
                InitRecord(Nothing, ModulationType.FSK75bps, filename)

            Case Else
                Throw New Exception
        End Select


        EnableButtons(False)
        Me.StopButton.Enabled = True
        stopflag = False

        mode = RunModeType.ReceiveFromWAV
        Me.UseWaitCursor = True

        UpdateProgress(states)

        Me.Text = Application.ProductName & " Receive From WAV"

        Me.Timer1.Start()
    End Sub

    ''' <summary>
    ''' An empty read means the WAV data is used up. The analysis loop still runs once with the
    ''' empty array, and teardown follows in the same tick.
    ''' </summary>
    Private Sub ProcessReceiveFromWAVFile()
        If IsRecordBufferEmpty() = False Then
            Dim packet As Byte() = GetRecordBytes()
            If packet.Length = 0 Then
                stopflag = True
            End If

            Dim packetnum As Integer = 0
            While packetnum >= 0
                packetnum = AnalyzeDataPacket(packet, states.rcv_framesize, states)

                ReDim packet(-1)
            End While
        End If

        UpdateProgress(states)

        If stopflag OrElse states.receivefin Then
            StopRecord()

            ' Saving follows the same rules as the live receive: a finished transfer is offered
            ' under `states.filename`, an unfinished one with ".partial" appended, and the error
            ' appears only when nothing arrived and the receive did not finish.
            If states.receivebytes > 0 Then
                If states.receivefin Then
                    SaveFileDialog1.FileName = states.filename
                Else
                    SaveFileDialog1.FileName = states.filename & ".partial"
                End If
                SaveFileDialog1.Filter = "All Files(*.*)|*.*"
                SaveFileDialog1.OverwritePrompt = True
                If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Using fs As New System.IO.FileStream(SaveFileDialog1.FileName, IO.FileMode.Create)
                        fs.Write(states.filecontents.ToArray, 0, states.filecontents.Count)
                    End Using
                End If
            Else
                If Not states.receivefin Then
                    MessageBox.Show("Cannot Receive File Information", "Error")
                End If
            End If

            mode = RunModeType.Idle
            EnableButtons(True)
            Me.StopButton.Enabled = False
            Me.UseWaitCursor = False
            Me.Text = Application.ProductName
        End If
    End Sub


End Class
