Option Strict On

Imports System
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Windows.Forms

Partial Public Class MainForm

    ''' <summary>
    ''' Opens the record side: the WAV file when a name is given, else InputDeviceID with its
    ''' buffers queued to the window handle. Sets up what OnRecord reads for the mode.
    ''' </summary>
    Private Sub InitRecord(ByVal handle As IntPtr, ByVal mode As ModulationType, ByVal filename As String)
        ' Each mode picks a decimation factor, a receive filter table, the symbol rate and the two
        ' tones. PSK2400bps gives the 1800 Hz carrier as both tones and a rate of 1200 symbols.
        ' Any other mode throws before any field is touched, so a failed call leaves the previous
        ' session's fields as they were.
        Dim rate, mark, space As Double
        wi_mode = mode
        wi_resample = 1
        Select Case mode
            Case ModulationType.FSK75bps
                ' Only FSK75bps works at a fifth of the sample rate, so every value below counts
                ' decimated samples. With def_samplerate at 11025, a symbol spans 11025 / 5 / 75 =
                ' 29.4 of them.
                wi_resample = 5
                wi_fir = New List(Of Double)(rc_2205_75_1)
                rate = 75 : mark = 390 : space = 450
            Case ModulationType.FSK300bps_1080Hz
                wi_fir = New List(Of Double)(rc_11025_300_1)
                rate = 300 : mark = 980 : space = 1180
            Case ModulationType.FSK300bps_1750Hz
                wi_fir = New List(Of Double)(rc_11025_300_1)
                rate = 300 : mark = 1650 : space = 1850
            Case ModulationType.FSK600bps
                wi_fir = New List(Of Double)(rc_11025_600_1)
                rate = 600 : mark = 1300 : space = 1700
            Case ModulationType.FSK1200bps
                wi_fir = New List(Of Double)(rc_11025_1200_1)
                rate = 1200 : mark = 1300 : space = 2100
            Case ModulationType.PSK2400bps
                wi_fir = New List(Of Double)(rrc_11025_1200_08)
                rate = 1200 : mark = 1800 : space = 1800
            Case Else
                Throw New Exception()
        End Select
        ' Mark is the tone OnPlay sends for bit 1, space the one for bit 0.
        wi_symbolwidth = def_samplerate / wi_resample / rate
        ' Tones become phase steps in radians per processed sample. The decimation factor scales
        ' them up because each processed sample covers several input samples. For the FSK1200bps
        ' mark, 2 * pi * 1300 / 11025 is about 0.741 rad.
        wi_omega_m = 2 * Math.PI * mark * wi_resample / def_samplerate
        wi_omega_s = 2 * Math.PI * space * wi_resample / def_samplerate
        wi_iir = New List(Of Double)(iir_lpf_11025_2205)

        ' Every accumulator and history is reset here, so no timing, gain or phase value from an
        ' earlier session carries into the new one.
        wi_resamplecount = 0 : wi_timecount = 0 : wi_bittime = 0 : wi_bittime2 = 0
        wi_level = 1 / 256.0 : wi_autogain = 16 : wi_dv = 0 : wi_dmk = 0 : wi_dsp = 0
        wi_gardner_dv1 = 0 : wi_gardner_dv2 = 0 : wi_gardner_c1 = 0 : wi_gardner_s1 = 0
        wi_gardner_c2 = 0 : wi_gardner_s2 = 0 : wi_vs = 0 : wi_vc = 0
        wi_cbit = 0 : wi_data = 0 : wi_lastphase = 0 : wi_d_omega = 0
        wi_dd = New List(Of Double)(New Double() {0, 0, 0, 0})
        wi_dd_1 = New List(Of Double)
        ' Both delay lines start zero-filled with one slot per coefficient of the chosen FIR
        ' table, so they are rebuilt whenever the mode, and with it the table, changes.
        wi_dc1 = New List(Of Double)(New Double(wi_fir.Count - 1) {})
        wi_ds1 = New List(Of Double)(New Double(wi_fir.Count - 1) {})
        wi_recordbuf = New List(Of Byte)

        If filename IsNot Nothing Then
            ' The 44-byte header that InitPlay writes: the format fields start at offset 20.
            wi_filest = New FileStream(filename, FileMode.Open, FileAccess.Read)
            ' The header read is fixed at 44 bytes, so the stream is left at offset 44, where
            ' samples are taken to begin. This matches the layout InitPlay writes, with the data
            ' chunk header at offset 36.
            Dim hdr(43) As Byte
            wi_filest.Read(hdr, 0, hdr.Length)
            wi_fmt.wFormatTag = BitConverter.ToUInt16(hdr, 20)
            wi_fmt.nChannels = BitConverter.ToUInt16(hdr, 22)
            wi_fmt.nSamplesPerSec = BitConverter.ToUInt32(hdr, 24)
            wi_fmt.nAvgBytesPerSec = BitConverter.ToUInt32(hdr, 28)
            wi_fmt.nBlockAlign = BitConverter.ToUInt16(hdr, 32)
            wi_fmt.wBitsPerSample = BitConverter.ToUInt16(hdr, 34)
            ' wi_fileactive marks the file as still being read; IsRecordBufferEmpty checks it
            ' after every OnRecord call.
            wi_fileactive = True
        Else
            ' Capture is opened at the fixed CreateFormat rate, which is what makes the filter
            ' tables and phase steps chosen above match the incoming samples.
            wi_fmt = CreateFormat()
            ' With CALLBACK_WINDOW the driver reports filled buffers as messages to the given
            ' window handle, so capture events arrive on that window's thread.
            Dim mmr As MMRESULT = waveInOpen(wi_handle, InputDeviceID, wi_fmt, handle, IntPtr.Zero, WaveInOutOpenFlags.CALLBACK_WINDOW)
            If mmr <> MMRESULT.MMSYSERR_NOERROR Then
                Throw New Exception(mmr.ToString())
            End If
            ' Four buffers of wi_bufferbytes each are prepared and queued before waveInStart. The
            ' driver then has somewhere to write as soon as capture begins, and while earlier
            ' buffers are still being processed.
            wi_ptrs = New IntPtr(3) {}
            For i As Integer = 0 To wi_ptrs.Length - 1
                wi_ptrs(i) = CreateHeader(wi_bufferbytes)
                waveInPrepareHeader(wi_handle, wi_ptrs(i), CType(Marshal.SizeOf(GetType(WAVEHDR)), UInteger))
                waveInAddBuffer(wi_handle, wi_ptrs(i), CType(Marshal.SizeOf(GetType(WAVEHDR)), UInteger))
            Next
            waveInStart(wi_handle)
        End If
    End Sub

    ''' <summary>
    ''' 11025 Hz 16-bit mono PCM, the rate every filter table is made for.
    ''' </summary>
    Private Function CreateFormat() As WAVEFORMATEX
        ' nBlockAlign and nAvgBytesPerSec are not assigned here directly; InitPlay writes into the
        ' WAV header whatever SetAutoParams leaves in them.
        Dim f As New WAVEFORMATEX
        f.wFormatTag = WAVE_FORMAT.WAVE_FORMAT_PCM
        f.nChannels = 1
        f.nSamplesPerSec = def_samplerate
        f.wBitsPerSample = 16
        f.SetAutoParams()
        Return f
    End Function

    ''' <summary>
    ''' A WAVEHDR and its buffer in unmanaged memory, freed by StopRecord and StopPlay.
    ''' </summary>
    Private Function CreateHeader(ByVal bytes As Integer) As IntPtr
        ' lpData must stay the first field of WAVEHDR. StopRecord, StopPlay and OnPlay all find
        ' the sample block by reading a pointer at offset 0 of the unmanaged header.
        Dim hdr As New WAVEHDR
        hdr.lpData = Marshal.AllocHGlobal(bytes)
        hdr.dwBufferLength = CUInt(bytes)
        ' The header lives in unmanaged memory because the driver keeps using it after the call
        ' returns. Both blocks are released with FreeHGlobal.
        Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WAVEHDR)))
        Marshal.StructureToPtr(hdr, ptr, False)
        Return ptr
    End Function

    Private Sub StopRecord()
        ' A file session needs only its stream closed. The device branch runs only while a handle
        ' is open, so calling this with nothing open does nothing.
        If wi_filest IsNot Nothing Then
            wi_filest.Close()
            wi_filest = Nothing
        ElseIf wi_handle <> IntPtr.Zero Then
            Dim mmr As MMRESULT

            ' waveInReset stops capture and returns every queued buffer, which is what allows the
            ' headers to be unprepared below.
            mmr = waveInReset(wi_handle)
            If mmr <> MMRESULT.MMSYSERR_NOERROR Then
                Throw New Exception(mmr.ToString())
            End If

            For i As Integer = 0 To wi_ptrs.Length - 1
                ' The loop waits, 10 ms per try, only while the driver reports
                ' WAVERR_STILLPLAYING. Any other result, success or not, goes on to free the
                ' memory.
                Do
                    Thread.Sleep(10)
                    mmr = waveInUnprepareHeader(wi_handle, wi_ptrs(i), CType(Marshal.SizeOf(GetType(WAVEHDR)), UInteger))
                Loop While mmr = MMRESULT.WAVERR_STILLPLAYING
                ' The data block's pointer is read out of the header's first field before the
                ' header itself is freed, since it cannot be read afterwards.
                Marshal.FreeHGlobal(Marshal.ReadIntPtr(wi_ptrs(i), 0))
                Marshal.FreeHGlobal(wi_ptrs(i))
                wi_ptrs(i) = IntPtr.Zero
            Next

            ' waveInClose comes only after all headers are unprepared and freed. If it fails, the
            ' exception leaves wi_handle still set.
            mmr = waveInClose(wi_handle)
            If mmr <> MMRESULT.MMSYSERR_NOERROR Then
                Throw New Exception(mmr.ToString())
            End If
            wi_handle = IntPtr.Zero
        End If
    End Sub

    Private Function GetRecordBytes() As Byte()
        ' Returns everything decoded so far and empties the buffer, so each byte is returned by
        ' exactly one call.
        Dim ar As Byte() = wi_recordbuf.ToArray()
        wi_recordbuf.Clear()
        Return ar
    End Function

    Private Function IsRecordBufferEmpty() As Boolean
        ' In file mode no callbacks arrive, so each check drives OnRecord once to pull more of the
        ' file through the demodulator.
        If wi_filest IsNot Nothing Then
            OnRecord(Nothing, Nothing)
            ' Once the file is no longer active, this reports not empty whatever the buffer holds.
            If Not wi_fileactive Then
                Return False
            End If
        End If
        Return (wi_recordbuf.Count = 0)
    End Function

    ''' <summary>
    ''' Opens the play side: a new WAV file when a name is given, else OutputDeviceID with its
    ''' buffers handed to OnPlay once each. Sets up what OnPlay reads for the mode.
    ''' </summary>
    Private Sub InitPlay(ByVal handle As IntPtr, ByVal mode As ModulationType, ByVal filename As String)
        ' wo_mode is read again on every call by OnPlay, SetPlayBytes, SetPlayTone and
        ' CreateInitialPacket.
        wo_mode = mode
        Select Case mode
            Case ModulationType.FSK75bps
                wo_symbolwidth = def_samplerate / 75.0
            Case ModulationType.FSK300bps_1080Hz, ModulationType.FSK300bps_1750Hz
                wo_symbolwidth = def_samplerate / 300.0
            Case ModulationType.FSK600bps
                wo_symbolwidth = def_samplerate / 600.0
            ' PSK2400bps shares the 1200 symbols per second of FSK1200bps. It reaches 2400 bits
            ' per second because OnPlay puts two bits in each symbol.
            Case ModulationType.FSK1200bps, ModulationType.PSK2400bps
                wo_symbolwidth = def_samplerate / 1200.0
            Case Else
                Throw New Exception()
        End Select
        ' Phase, timing and the PSK filter histories carry from one chunk to the next, so
        ' resetting them here gives each session a clean start.
        wo_phase = 0 : wo_phase1 = 0 : wo_bittime = 0
        wo_playbuf = New List(Of UShort())
        wo_buf1 = New List(Of Double)
        wo_buf2 = New List(Of Double)
        wo_fmt = CreateFormat()

        If filename IsNot Nothing Then
            ' The two sizes, at offsets 4 and 40, are filled in by StopPlay.
            wo_filest = New FileStream(filename, FileMode.Create)
            ' BinaryWriter writes the header little-endian: "RIFF" and a size placeholder, a
            ' 16-byte fmt chunk in WAVEFORMATEX field order, then "data" and its size placeholder,
            ' 44 bytes in all. The writer is not disposed, because disposing it would close
            ' wo_filest, which OnPlay and StopPlay still use.
            Dim bw As New BinaryWriter(wo_filest)
            bw.Write(Encoding.ASCII.GetBytes("RIFF"))
            bw.Write(0UI)
            bw.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            bw.Write(16UI)
            bw.Write(wo_fmt.wFormatTag)
            bw.Write(wo_fmt.nChannels)
            bw.Write(wo_fmt.nSamplesPerSec)
            bw.Write(wo_fmt.nAvgBytesPerSec)
            bw.Write(wo_fmt.nBlockAlign)
            bw.Write(wo_fmt.wBitsPerSample)
            bw.Write(Encoding.ASCII.GetBytes("data"))
            bw.Write(0UI)
            bw.Flush()
        Else
            ' As with recording, completed buffers are reported as messages to the given window
            ' handle.
            Dim mmr As MMRESULT = waveOutOpen(wo_handle, OutputDeviceID, wo_fmt, handle, IntPtr.Zero, WaveInOutOpenFlags.CALLBACK_WINDOW)
            If mmr <> MMRESULT.MMSYSERR_NOERROR Then
                Throw New Exception(mmr.ToString())
            End If
            ' Two buffers, so the closing tone outlasts what is still queued when StopPlay resets.
            wo_ptrs = New IntPtr(1) {}
            For i As Integer = 0 To wo_ptrs.Length - 1
                ' The buffers are prepared once and reused for the whole session; OnPlay changes
                ' only their contents and dwBufferLength.
                wo_ptrs(i) = CreateHeader(wo_bufferbytes)
                waveOutPrepareHeader(wo_handle, wo_ptrs(i), CType(Marshal.SizeOf(GetType(WAVEHDR)), UInteger))
            Next
            ' Calling OnPlay directly primes each buffer with queued symbols or silence and writes
            ' it to the device, which starts playback.
            For i As Integer = 0 To wo_ptrs.Length - 1
                OnPlay(wo_handle, wo_ptrs(i))
            Next
        End If
    End Sub

    Private Sub OnPlay(ByVal hwo As IntPtr, ByVal whptr As IntPtr)
        ' With neither a device nor a file open there is nowhere to send samples. A late call
        ' after StopPlay therefore returns without taking anything from the queue.
        If wo_handle = IntPtr.Zero AndAlso wo_filest Is Nothing Then
            Return
        End If

        Dim buf As Short()
        If (wo_playbuf.Count > 0) Then
            ' Chunks are consumed oldest first. Each UShort holds one 10-bit character, sent least
            ' significant bit first.
            Dim buf_in As UShort() = wo_playbuf(0)
            wo_playbuf.RemoveAt(0)

            Dim bufs As List(Of Short) = New List(Of Short)
            Select Case wo_mode
                Case ModulationType.FSK75bps, ModulationType.FSK300bps_1080Hz, ModulationType.FSK300bps_1750Hz, ModulationType.FSK600bps, ModulationType.FSK1200bps
                    ' Index 0 of freqs is the tone for a 0 bit and index 1 the tone for a 1 bit,
                    ' matching the space and mark pairs in InitRecord. For FSK75bps, a 0 sends 450
                    ' Hz and a 1 sends 390 Hz.
                    Dim freqs As Double()
                    Select Case wo_mode
                        Case ModulationType.FSK75bps
                            freqs = New Double() {2 * Math.PI * 450.0 / def_samplerate, 2 * Math.PI * 390.0 / def_samplerate}
                        Case ModulationType.FSK300bps_1080Hz
                            freqs = New Double() {2 * Math.PI * 1180 / def_samplerate, 2 * Math.PI * 980 / def_samplerate}
                        Case ModulationType.FSK300bps_1750Hz
                            freqs = New Double() {2 * Math.PI * 1850 / def_samplerate, 2 * Math.PI * 1650 / def_samplerate}
                        Case ModulationType.FSK600bps
                            freqs = New Double() {2 * Math.PI * 1700.0 / def_samplerate, 2 * Math.PI * 1300.0 / def_samplerate}
                        Case ModulationType.FSK1200bps
                            freqs = New Double() {2 * Math.PI * 2100.0 / def_samplerate, 2 * Math.PI * 1300.0 / def_samplerate}
                        Case Else
                            Throw New Exception()
                    End Select

                    Dim i = 0
                    Dim j = 0
                    Dim w = buf_in(i)
                    ' wo_bittime still holds the fraction of a sample by which the previous
                    ' chunk's last symbol overran its boundary. The first bit here is credited
                    ' with that much phase, so the waveform stays continuous across chunks.
                    wo_phase += freqs(w And 1) * wo_bittime

                    ' A sample interval that straddles a bit boundary advances by the old tone for
                    ' the part before it and by the new tone for the part after. With a width of
                    ' 9.1875, the tenth sample brings wo_bittime to 10, which drops to 0.8125. The
                    ' old tone then gets 0.1875 of a step and the new one 0.8125.
                    Do
                        bufs.Add(CShort(Math.Sin(wo_phase) * Short.MaxValue))
                        wo_bittime += 1
                        If (wo_bittime < wo_symbolwidth) Then
                            wo_phase += freqs(w And 1)
                        Else
                            wo_bittime -= wo_symbolwidth
                            wo_phase += freqs(w And 1) * (1 - wo_bittime)
                            w = w >> 1
                            ' j counts the bits used from the current character; after 10 the next
                            ' character is loaded. When the chunk runs out the loop ends, leaving
                            ' the fraction in wo_bittime for the next call.
                            j += 1
                            If (j >= 10) Then
                                j = 0
                                i += 1
                                If (i >= buf_in.Length) Then
                                    Exit Do
                                End If
                                w = buf_in(i)
                            End If
                            wo_phase += freqs(w And 1) * wo_bittime
                        End If
                    Loop

                Case ModulationType.PSK2400bps
                    ' PSK2400bps sends a single 1800 Hz carrier and encodes each pair of bits as a
                    ' change of phase rather than an absolute phase.
                    Dim phaseS = 2 * Math.PI * 1800.0 / def_samplerate 'carrier

                    ' The two low bits pick the phase change: 0 advances by 1/8 turn, 2 by 3/8, 3
                    ' by 5/8 and 1 by 7/8. In that order neighbouring changes differ in only one
                    ' bit.
                    Dim shifts = New Double() {2 * Math.PI * 1 / 8, 2 * Math.PI * 7 / 8, 2 * Math.PI * 3 / 8, 2 * Math.PI * 5 / 8}
                    Dim i = 0
                    Dim j = 0
                    Dim w = buf_in(i)
                    wo_phase1 += shifts(w And 3)
                    ' Subtracting a full turn once the phase passes 7, just over 2 pi, keeps the
                    ' value bounded without changing its cosine or sine.
                    If wo_phase1 > 7.0 Then  'To prevent overflow
                        wo_phase1 -= 2 * Math.PI
                    End If
                    ' The symbol's cosine and sine enter the filter only on the sample where a
                    ' symbol starts, and zeros enter on every other sample. The FIR table thus
                    ' shapes isolated impulses into the sent pulses.
                    Dim cos As Double = Math.Cos(wo_phase1)
                    Dim sin As Double = Math.Sin(wo_phase1)

                    Do
                        wo_buf1.Add(cos)
                        wo_buf2.Add(sin)
                        ' Both delay lines are trimmed to the table length. They persist across
                        ' calls, so a pulse begun near the end of one chunk finishes in the next.
                        While wo_buf1.Count > rrc_11025_1200_08.Length
                            wo_buf1.RemoveAt(0)
                        End While
                        While wo_buf2.Count > rrc_11025_1200_08.Length
                            wo_buf2.RemoveAt(0)
                        End While
                        Dim sig1 As Double = 0.0
                        Dim sig2 As Double = 0.0

                        Dim k As Integer
                        ' Index 0 holds the oldest input, so coefficient k multiplies the value
                        ' that arrived Count - 1 - k samples ago.
                        For k = 0 To wo_buf1.Count - 1
                            sig1 = sig1 + (wo_buf1.Item(k) * rrc_11025_1200_08(k))
                            sig2 = sig2 + (wo_buf2.Item(k) * rrc_11025_1200_08(k))
                        Next

                        ' The filtered pair is mixed onto the carrier as cos * sig1 + sin * sig2.
                        ' Multiplying by wo_symbolwidth offsets the fact that only one sample per
                        ' symbol is nonzero. The result must stay within Short range, since CShort
                        ' throws on overflow.
                        Dim val1 = (Math.Cos(wo_phase) * sig1 + Math.Sin(wo_phase) * sig2) * 30000 * wo_symbolwidth * 0.71
                        bufs.Add(CShort(val1))
                        wo_phase += phaseS
                        If wo_phase > 7.0 Then  'To prevent overflow
                            wo_phase -= 2 * Math.PI
                        End If
                        wo_bittime += 1
                        ' A boundary comes about every 9.19 samples. The excess beyond it stays in
                        ' wo_bittime, so symbol starts shift across sample positions just as FSK
                        ' bit changes do.
                        If wo_bittime >= wo_symbolwidth Then       ' Completed to modulate two bits
                            wo_bittime -= wo_symbolwidth
                            ' Each symbol uses two bits, so a 10-bit character spans five symbols
                            ' and j advances by 2.
                            w = w >> 2
                            j += 2
                            If j >= 10 Then
                                j = 0
                                i += 1
                                If i >= buf_in.Length Then
                                    Exit Do
                                End If
                                w = buf_in(i)
                            End If
                            wo_phase1 += shifts(w And 3)
                            If wo_phase1 > 7.0 Then  'To prevent overflow
                                wo_phase1 -= 2 * Math.PI
                            End If
                            cos = Math.Cos(wo_phase1)
                            sin = Math.Sin(wo_phase1)
                        Else
                            cos = 0
                            sin = 0
                        End If
                    Loop

                Case Else
                    Throw New Exception()
            End Select
            buf = bufs.ToArray()
        Else
            ' With nothing queued, a block of silence is produced so the buffer still goes back to
            ' the device and callbacks keep coming.
            buf = New Short(wi_bufferbytes - 1) {}
        End If

        If wo_filest IsNot Nothing Then
            ' Each sample is written as two bytes in BitConverter's byte order after the 44-byte
            ' header. StopPlay later counts these bytes when it patches the sizes.
            For i As Integer = 0 To buf.Length - 1
                wo_filest.Write(BitConverter.GetBytes(buf(i)), 0, 2)
            Next
        End If

        If (wo_handle <> IntPtr.Zero) Then
            ' Samples are copied into the block that lpData points to. dwBufferLength is set to
            ' the bytes actually used, which varies from chunk to chunk.
            Marshal.Copy(buf, 0, Marshal.ReadIntPtr(whptr, 0), buf.Length)
            Marshal.WriteInt32(whptr, Marshal.OffsetOf(GetType(WAVEHDR), "dwBufferLength").ToInt32(), buf.Length * 2)
            Dim mmr As MMRESULT = waveOutWrite(hwo, whptr, CType(Marshal.SizeOf(GetType(WAVEHDR)), UInteger))
            If mmr <> MMRESULT.MMSYSERR_NOERROR Then
            End If
        End If
    End Sub

    Private Sub StopPlay()
        ' Both sizes are derived from where writing stopped. For 1000 samples the file is 2044
        ' bytes, so offset 4 gets 2036 (the file minus its first 8 bytes) and offset 40 gets 2000
        ' (the sample bytes after the header).
        If wo_filest IsNot Nothing Then
            Dim pos As Long = wo_filest.Position
            wo_filest.Seek(4, SeekOrigin.Begin)
            wo_filest.Write(BitConverter.GetBytes(pos - 8), 0, 4)
            wo_filest.Seek(40, SeekOrigin.Begin)
            wo_filest.Write(BitConverter.GetBytes(pos - 44), 0, 4)

            wo_filest.Close()
            wo_filest = Nothing
        End If

        ' The device is torn down as in StopRecord: reset returns the queued buffers, each header
        ' is unprepared and both of its blocks freed, then the handle is closed.
        If wo_handle <> IntPtr.Zero Then
            Dim mmr As MMRESULT = waveOutReset(wo_handle)
            If mmr <> MMRESULT.MMSYSERR_NOERROR Then
                Throw New Exception(mmr.ToString())
            End If

            For i As Integer = 0 To wo_ptrs.Length - 1
                Do
                    Thread.Sleep(10)
                    mmr = waveOutUnprepareHeader(wo_handle, wo_ptrs(i), CType(Marshal.SizeOf(GetType(WAVEHDR)), UInteger))
                Loop While mmr = MMRESULT.WAVERR_STILLPLAYING
                Marshal.FreeHGlobal(Marshal.ReadIntPtr(wo_ptrs(i), 0))
                Marshal.FreeHGlobal(wo_ptrs(i))
                wo_ptrs(i) = IntPtr.Zero
            Next

            mmr = waveOutClose(wo_handle)
            If mmr <> MMRESULT.MMSYSERR_NOERROR Then
                Throw New Exception(mmr.ToString())
            End If
            wo_handle = IntPtr.Zero
        End If

        ' Chunks not yet played are dropped here, so the next session starts with an empty queue.
        wo_playbuf.Clear()
    End Sub

    Private Sub SetPlayBytes(ByVal buf As Byte())
        ' Empty or missing input queues nothing.
        If buf Is Nothing OrElse buf.Length = 0 Then
            Return
        End If

        Dim bits As Integer
        Select Case wo_mode
            Case ModulationType.FSK75bps
                ' Chunk size in characters keeps one chunk under 4096 samples, at 10 bits per
                ' character and 11025 / rate samples per bit. For FSK1200bps that is floor(4096 /
                ' 9.1875 / 10) = 44 characters, about 4042 samples; FSK75bps gets 2. PSK2400bps
                ' divides by 2400 because two bits share a symbol, giving 89 characters.
                bits = CInt(Math.Floor(4096 / (def_samplerate / 75) / 10))
            Case ModulationType.FSK300bps_1080Hz, ModulationType.FSK300bps_1750Hz
                bits = CInt(Math.Floor(4096 / (def_samplerate / 300) / 10))
            Case ModulationType.FSK600bps
                bits = CInt(Math.Floor(4096 / (def_samplerate / 600) / 10))
            Case ModulationType.FSK1200bps
                bits = CInt(Math.Floor(4096 / (def_samplerate / 1200) / 10))
            Case ModulationType.PSK2400bps
                bits = CInt(Math.Floor(4096 / (def_samplerate / 2400) / 10))
            Case Else
                Throw New Exception()
        End Select

        Dim j As Integer = 0
        Do While (buf.Length - j > 0)
            Dim buf_out As UShort()
            Dim l As Integer = buf.Length - j
            If (l >= bits) Then
                l = bits
            End If
            buf_out = New UShort(l - 1) {}
            For i As Integer = 0 To buf_out.Length - 1
                ' Each byte becomes a 10-bit character: bit 0 is a 0, bits 1 to 8 hold the byte,
                ' bit 9 is a 1. For &H41, shifting gives &H82 and adding &H200 gives &H282, sent
                ' low bit first as 0 1 0 0 0 0 0 1 0 1.
                Dim n As UShort = CType(buf(j + i), UShort) << 1
                buf_out(i) = CType(&H200 + n, UShort)
            Next
            wo_playbuf.Add(buf_out)
            j += buf_out.Length
        Loop

        ' With a file and no device there are no callbacks to drain the queue. Every chunk is
        ' therefore synthesized and written before this returns.
        If wo_filest IsNot Nothing AndAlso wo_handle = IntPtr.Zero Then
            Do While (wo_playbuf.Count > 0)
                OnPlay(IntPtr.Zero, IntPtr.Zero)
            Loop
        End If

    End Sub

    ''' <summary>
    ''' count is a number of 10-bit characters, as in SetPlayBytes. A count of zero or less queues
    ''' nothing.
    ''' </summary>
    Private Sub SetPlayTone(ByVal count As Integer)
        If count = 0 Then
            Return
        End If

        Dim bits As Integer
        Select Case wo_mode
            Case ModulationType.FSK75bps
                bits = CInt(Math.Floor(4096 / (def_samplerate / 75) / 10))
            Case ModulationType.FSK300bps_1080Hz, ModulationType.FSK300bps_1750Hz
                bits = CInt(Math.Floor(4096 / (def_samplerate / 300) / 10))
            Case ModulationType.FSK600bps
                bits = CInt(Math.Floor(4096 / (def_samplerate / 600) / 10))
            Case ModulationType.FSK1200bps
                bits = CInt(Math.Floor(4096 / (def_samplerate / 1200) / 10))
            Case ModulationType.PSK2400bps
                bits = CInt(Math.Floor(4096 / (def_samplerate / 2400) / 10))
            Case Else
                Throw New Exception()
        End Select

        Dim j As Integer = 0
        Do While (count - j > 0)
            Dim buf_out As UShort()
            Dim l As Integer = count - j
            If (l >= bits) Then
                l = bits
            End If
            buf_out = New UShort(l - 1) {}
            For i As Integer = 0 To buf_out.Length - 1
                ' &H2AA is binary 10 1010 1010, sent low bit first as 0 1 0 1 and so on. In FSK
                ' modes this alternates between the two tones on every bit. In PSK2400bps every
                ' bit pair gives index 2, so each symbol advances the phase by 3/8 turn.
                buf_out(i) = &H2AAUS
            Next
            wo_playbuf.Add(buf_out)
            j += buf_out.Length
        Loop

        If wo_filest IsNot Nothing AndAlso wo_handle = IntPtr.Zero Then
            Do While (wo_playbuf.Count > 0)
                OnPlay(IntPtr.Zero, IntPtr.Zero)
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Only chunks still waiting are counted, not buffers already written to the device, so empty
    ''' does not mean the sound has finished playing.
    ''' </summary>
    Private Function IsPlayBufferEmpty() As Boolean
        Return (wo_playbuf.Count = 0)
    End Function

    Private Function CreateInitialPacket(ByVal st As StateHolder, ByVal framesize As Integer, ByVal headersize As Integer) As Byte()
        ' A frame is an &HFF marker, a two-byte packet number, framesize payload bytes and a
        ' two-byte CRC, framesize + 5 bytes in all. The initial packet is number 0.
        Dim buf As Byte() = New Byte(framesize + 1 + 2 + 2 - 1) {}

        buf(0) = &HFF
        buf(1) = &H0
        buf(2) = &H0
        ' The payload opens with the file size as four bytes, followed by a zero-terminated name
        ' starting at byte 7.
        Array.Copy(BitConverter.GetBytes(CInt(st.filesize)), 0, buf, 3, 4)
        st.filenamebuf = Encoding.ASCII.GetBytes(st.filename)
        ' In FSK75bps a fixed four-byte name replaces the file's own. Names of 14 bytes or more
        ' are cut to 14 and terminated at byte 21, so framesize must be at least 19 for the
        ' terminator to fall before the CRC.
        If wo_mode = ModulationType.FSK75bps Then
            buf(7) = &H74
            buf(8) = &H65
            buf(9) = &H73
            buf(10) = &H74
            buf(11) = &H0
        ElseIf (st.filenamebuf.Length >= 14) Then
            Array.Copy(st.filenamebuf, 0, buf, 7, 14)
            buf(21) = &H0
        Else
            Array.Copy(st.filenamebuf, 0, buf, 7, st.filenamebuf.Length)
            buf(st.filenamebuf.Length + 7) = &H0
        End If

        ' The table-driven CRC starts at &HFFFF and is inverted at the end. It covers bytes 1
        ' through framesize + 2, the number and payload but not the marker, and is stored low byte
        ' first.
        Dim crc As UShort = &HFFFFUS
        For i As Integer = 1 To framesize + 2
            crc = crctable((crc Xor buf(i)) And &HFF) Xor (crc >> 8)
        Next
        crc = crc Xor &HFFFFUS
        buf(framesize + 3) = CType((crc Mod 256), Byte)
        buf(framesize + 4) = CType((crc \ 256), Byte)

        ' The initial packet's finished CRC seeds every data packet's CRC. Data packets therefore
        ' check out only against a receiver that has decoded the same initial packet.
        st.crcdef = crc

        Dim lbuf As List(Of Byte) = New List(Of Byte)
        ' headersize &HFF bytes precede the frame. The receiver shortens any run of &HFF to its
        ' last byte and takes that byte as the marker.
        For i As Integer = 0 To headersize - 1
            lbuf.Add(&HFF)
        Next
        lbuf.AddRange(buf)

        Return lbuf.ToArray()
    End Function

    Private Function CreateDataPacket(ByVal packetnum As Integer, ByVal data As Byte(), ByVal framesize As Integer, ByVal headersize As Integer, ByVal st As StateHolder) As Byte()
        If data.Length <> framesize Then
            Throw New Exception()
        End If

        Dim buf As Byte() = New Byte(framesize + 1 + 2 + 2 - 1) {}

        buf(0) = &HFF
        ' Packet numbers are split base 255, so the low byte is at most 254 and never equals the
        ' &HFF marker. For packet 300 the bytes are 45 and 1, and the receiver rebuilds 45 + 1 *
        ' 255 = 300.
        buf(1) = CType((packetnum Mod 255), Byte)
        buf(2) = CType((packetnum \ 255), Byte)
        Array.Copy(data, 0, buf, 3, data.Length)

        ' The seed is the initial packet's CRC rather than &HFFFF, matching what AnalyzeDataPacket
        ' uses for nonzero packet numbers.
        Dim crc As UShort = st.crcdef
        For i As Integer = 1 To framesize + 2
            crc = crctable((crc Xor buf(i)) And &HFF) Xor (crc >> 8)
        Next
        crc = crc Xor &HFFFFUS
        buf(framesize + 3) = CType((crc Mod 256), Byte)
        buf(framesize + 4) = CType((crc \ 256), Byte)

        Dim lbuf As List(Of Byte) = New List(Of Byte)
        For i As Integer = 0 To headersize - 1
            lbuf.Add(&HFF)
        Next
        lbuf.AddRange(buf)

        Return lbuf.ToArray()
    End Function

    Private Function CreateRequestPacket(ByVal packetnums As Integer(), ByVal headersize As Integer) As Byte()
        ' A request holds a list of packet numbers under one CRC: the marker, two bytes per number
        ' split base 255, then a CRC seeded with &HFFFF over the number bytes.
        Dim buf As Byte() = New Byte(1 + packetnums.Count * 2 + 2) {}

        buf(0) = &HFF
        Dim k As Integer = 1
        Dim crc As UShort = &HFFFFUS
        For j As Integer = 0 To packetnums.Count - 1
            buf(k) = CType((packetnums(j) Mod 255), Byte)
            buf(k + 1) = CType((packetnums(j) \ 255), Byte)
            crc = crctable((crc Xor buf(k)) And &HFF) Xor (crc >> 8)
            crc = crctable((crc Xor buf(k + 1)) And &HFF) Xor (crc >> 8)
            k += 2
        Next
        crc = crc Xor &HFFFFUS
        buf(k) = CType((crc Mod 256), Byte)
        buf(k + 1) = CType((crc \ 256), Byte)

        Dim lbuf As List(Of Byte) = New List(Of Byte)
        For i As Integer = 0 To headersize - 1
            lbuf.Add(&HFF)
        Next
        lbuf.AddRange(buf)

        Return lbuf.ToArray()
    End Function

    Private Function AnalyzeRequestPacket(ByVal data As Byte(), ByVal st As StateHolder, ByVal packetcount As Integer) As Integer()
        ' Bytes accumulate in st.protocolbuf across calls, so a request split over several reads
        ' is found once enough of it has arrived.
        st.protocolbuf.AddRange(data)

        Dim buf As Byte()
        Dim lbuf As List(Of Integer)
        Do
            ' Resynchronize: drop everything before the first &HFF, then shorten a run of &HFF to
            ' its last byte. Position 1 then holds the first number byte, which is never &HFF.
            Do While st.protocolbuf.Count > 0 AndAlso st.protocolbuf(0) <> &HFF
                st.protocolbuf.RemoveAt(0)
            Loop
            Do While st.protocolbuf.Count > 1 AndAlso st.protocolbuf(1) = &HFF
                st.protocolbuf.RemoveAt(0)
            Loop

            ' A full request is 1 + 2 * packetcount + 2 bytes. With fewer buffered, the partial
            ' frame is kept and an empty array returned, to be completed by later calls.
            If st.protocolbuf.Count >= 1 + 2 * packetcount + 2 Then
                buf = New Byte(1 + 2 * packetcount + 2 - 1) {}
                st.protocolbuf.CopyTo(0, buf, 0, buf.Length)
                ' The first byte is removed before the check, so after a failed CRC the next pass
                ' starts one byte further on.
                st.protocolbuf.RemoveAt(0)

                Dim crc As UShort = &HFFFFUS
                For i As Integer = 1 To buf.Length - 1 - 2
                    crc = crctable((crc Xor buf(i)) And &HFF) Xor (crc >> 8)
                Next
                crc = crc Xor &HFFFFUS

                lbuf = New List(Of Integer)
                For i As Integer = 0 To packetcount - 1
                    ' Numbers are rebuilt base 255. Any that decode to &HFEFF (low byte 254, high
                    ' byte 255) are left out of the result.
                    Dim d As Integer = buf(1 + i * 2) + buf(2 + i * 2) * 255
                    If d <> &HFEFF Then
                        lbuf.Add(d)
                    End If
                Next

                If crc = System.BitConverter.ToUInt16(buf, 11) Then
                    Exit Do
                Else
                    st.totalerrors += 1
                End If
            Else
                Return New Integer(-1) {}
            End If
        Loop

        ' On success the rest of the frame is removed. One byte is already gone, hence the - 1.
        st.protocolbuf.RemoveRange(0, buf.Length - 1)
        Return lbuf.ToArray()
    End Function

    Private Function AnalyzeDataPacket(ByVal data As Byte(), ByVal framesize As Integer, ByVal st As StateHolder) As Integer
        ' Bytes gather in st.protocolbuf, and the loops below resynchronize on the marker as in
        ' AnalyzeRequestPacket.
        st.protocolbuf.AddRange(data)

        Dim crc As UShort
        Dim packetnum As Integer
        Dim buf As Byte()
        Do
            Do While st.protocolbuf.Count > 0 AndAlso st.protocolbuf(0) <> &HFF
                st.protocolbuf.RemoveAt(0)
            Loop
            Do While st.protocolbuf.Count > 1 AndAlso st.protocolbuf(1) = &HFF
                st.protocolbuf.RemoveAt(0)
            Loop

            ' Only a complete frame of framesize + 5 bytes is examined. Otherwise -1 means nothing
            ' is decodable yet, and the partial bytes stay buffered.
            If st.protocolbuf.Count >= framesize + 1 + 2 + 2 Then
                buf = New Byte(framesize + 1 + 2 + 2 - 1) {}
                st.protocolbuf.CopyTo(0, buf, 0, buf.Length)

                packetnum = buf(1) + buf(2) * 255
                ' Packet 0 is checked with the &HFFFF seed the sender used. Other numbers use
                ' st.crcdef, which is right only after packet 0 has been accepted and stored it
                ' below.
                If (packetnum = 0) Then
                    crc = &HFFFFUS
                Else
                    crc = st.crcdef
                End If
                For i As Integer = 1 To buf.Length - 2 - 1
                    crc = crctable((crc Xor buf(i)) And &HFF) Xor (crc >> 8)
                Next
                crc = crc Xor &HFFFFUS
                ' On a bad CRC, a number from 1 to maxpacketsnum is still trusted: that packet is
                ' recorded as missing unless already known, and sendpacketnum points at it. Only
                ' one byte is dropped, so a real frame starting inside this one can still be
                ' found.
                If crc <> BitConverter.ToUInt16(buf, framesize + 1 + 2 + 2 - 2) Then
                    If packetnum > 0 AndAlso packetnum <= st.maxpacketsnum Then
                        If Not st.packets.ContainsKey(packetnum) Then
                            st.packets(packetnum) = False
                        End If
                        st.sendpacketnum = packetnum
                    End If
                    st.totalerrors += 1
                    st.protocolbuf.RemoveAt(0)
                Else
                    ' A good frame numbered above maxpacketsnum counts as an error and is
                    ' discarded whole.
                    st.sendpacketnum = packetnum
                    If packetnum <= st.maxpacketsnum Then
                        Exit Do
                    End If
                    st.totalerrors += 1
                    st.protocolbuf.RemoveRange(0, buf.Length)
                End If
            Else
                Return -1
            End If
        Loop

        ' A packet already received is dropped and its number returned without its data being
        ' stored again. Duplicates leave filecontents and receivebytes unchanged.
        If st.packets.ContainsKey(packetnum) AndAlso st.packets(packetnum) = True Then
            st.protocolbuf.RemoveRange(0, buf.Length)
            Return packetnum
        End If

        If packetnum = 0 Then
            ' The data packet count is rounded up from the file size: 1000 bytes in 64-byte frames
            ' give (1000 + 63) \ 64 = 16.
            st.filesize = BitConverter.ToUInt32(buf, 3)
            st.maxpacketsnum = CInt((st.filesize + framesize - 1) \ framesize)

            ' The name is read from offset 7 up to the first zero byte; if no zero is found, a
            ' fixed name is used.
            Dim l As Integer = -1
            For i As Integer = 0 To buf.Length - 8
                If buf(i + 7) = 0 Then
                    l = i
                    Exit For
                End If
            Next

            If l < 0 Then
                st.filename = "noname"
            Else
                st.filename = Encoding.UTF8.GetString(buf, 7, l)
            End If

            If st.packets.ContainsKey(packetnum) Then
                st.packets(packetnum) = True
            Else
                st.packets.Add(packetnum, True)
            End If
            ' Storing the verified CRC makes it the seed for checking every later data packet.
            st.crcdef = crc

        Else
            ' The last packet holds only what is left of the file: with 1000 bytes and a framesize
            ' of 64, packet 16 starts at 960 and holds 40 bytes.
            Dim len As Integer = framesize
            If (packetnum - 1) * framesize + len > st.filesize Then
                len = CInt(st.filesize - (packetnum - 1) * framesize)
            End If

            ' filecontents grows to the end of this packet, and any gap from packets not yet
            ' received is filled with &H3F. Packets can thus land in any order, and later ones
            ' overwrite the filler.
            For i As Integer = st.filecontents.Count To ((packetnum - 1) * framesize + len) - 1
                st.filecontents.Add(&H3F)
            Next

            For i As Integer = 0 To len - 1
                st.filecontents((packetnum - 1) * framesize + i) = buf(i + 3)
            Next

            If st.packets.ContainsKey(packetnum) Then
                st.packets(packetnum) = True
            Else
                st.packets.Add(packetnum, True)
            End If
            st.receivebytes += len

        End If

        ' Reception is complete when every number from 0 through maxpacketsnum is marked received,
        ' the initial packet included. Once st.receivefin is true it stays true.
        Dim rcvfin As Boolean = True
        For i As Integer = 0 To st.maxpacketsnum
            If Not (st.packets.ContainsKey(i) AndAlso st.packets(i)) Then
                rcvfin = False
                Exit For
            End If
        Next
        st.receivefin = If(st.receivefin OrElse rcvfin, True, False)

        ' The accepted frame is removed only here, after its bytes have been copied out.
        st.protocolbuf.RemoveRange(0, buf.Length)

        Return packetnum
    End Function

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AboutToolStripMenuItem.Click
        Dim about As AboutForm = New AboutForm()
        about.ShowDialog()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Menu items and buttons call the same Start methods, passing Nothing where the drag-drop
    ''' handlers below pass the dropped path.
    ''' </summary>
    Private Sub SendSimplexToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendSimplexToolStripMenuItem.Click
        StartSendSimplex(Nothing)
    End Sub

    Private Sub SendToWAVFileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendToWAVFileToolStripMenuItem.Click
        StartSendToWAVFile(Nothing)
    End Sub

    Private Sub SendWithRetryToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendWithRetryToolStripMenuItem.Click
        StartSendWithRetry(Nothing)
    End Sub

    Private Sub ReceiveSimplexToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReceiveSimplexToolStripMenuItem.Click
        StartReceiveSimplex()
    End Sub

    Private Sub ReceiveFromWAVFileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReceiveFromWAVFileToolStripMenuItem.Click
        StartReceiveFromWAVFile(Nothing)
    End Sub

    Private Sub ReceiveWithRetryToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReceiveWithRetryToolStripMenuItem.Click
        StartReceiveWithRetry()
    End Sub

    Private Sub SendSimplexButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendSimplexButton.Click
        StartSendSimplex(Nothing)
    End Sub

    Private Sub SendToWAVFileButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendToWAVFileButton.Click
        StartSendToWAVFile(Nothing)
    End Sub

    Private Sub SendWithRetryButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendWithRetryButton.Click
        StartSendWithRetry(Nothing)
    End Sub

    Private Sub ReceiveSimplexButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReceiveSimplexButton.Click
        StartReceiveSimplex()
    End Sub

    Private Sub ReceiveFromWAVFileButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReceiveFromWAVFileButton.Click
        StartReceiveFromWAVFile(Nothing)
    End Sub

    Private Sub ReceiveWithRetryButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReceiveWithRetryButton.Click
        StartReceiveWithRetry()
    End Sub

    Private Sub SendSimplexButton_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles SendSimplexButton.DragDrop
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())
            If files.Length = 1 Then
                StartSendSimplex(files(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' This one handler serves all three send buttons and allows a drop only for exactly one file.
    ''' WinForms raises DragDrop only when DragEnter has set an effect, which is why the send drop
    ''' handlers can take files(0) directly.
    ''' </summary>
    Private Sub SendButton_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles SendSimplexButton.DragEnter, SendToWAVFileButton.DragEnter, SendWithRetryButton.DragEnter
        e.Effect = DragDropEffects.None
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())
            If files.Length = 1 Then
                e.Effect = DragDropEffects.Copy
            End If
        End If
    End Sub

    Private Sub ReceiveFromWAVFileButton_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles ReceiveFromWAVFileButton.DragDrop
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())
            If files.Length = 1 Then
                ' Reception starts only for a single file whose extension is .wav in any letter
                ' case, the same test ReceiveFromWAVFileButton_DragEnter applies.
                If Path.GetExtension(files(0)).ToLowerInvariant() = ".wav" Then
                    StartReceiveFromWAVFile(files(0))
                End If
            End If
        End If
    End Sub

    Private Sub ReceiveFromWAVFileButton_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles ReceiveFromWAVFileButton.DragEnter
        e.Effect = DragDropEffects.None
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())
            If files.Length = 1 Then
                If Path.GetExtension(files(0)).ToLowerInvariant() = ".wav" Then
                    e.Effect = DragDropEffects.Copy
                End If
            End If
        End If
    End Sub

    Private Sub SendToWAVFileButton_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles SendToWAVFileButton.DragDrop
        StartSendToWAVFile(DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())(0))
    End Sub

    Private Sub SendWithRetryButton_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles SendWithRetryButton.DragDrop
        Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())
        StartSendWithRetry(files(0))
    End Sub

    Private Sub EnableButtons(ByVal enable As Boolean)
        ' The speed choice is switched together with every send and receive control, so the mode
        ' cannot be changed from the form while they are disabled.
        ComboBoxSpeed.Enabled = enable
        SendGroupBox.Enabled = enable
        ReceiveGroupBox.Enabled = enable
        SendToolStripMenuItem.Enabled = enable
        ReceiveToolStripMenuItem.Enabled = enable
    End Sub

End Class
