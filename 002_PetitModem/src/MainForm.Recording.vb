Imports System.Runtime.InteropServices

Partial Public Class MainForm

#Region "JP: 録音周りのコード" 'EN: codes around recording

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'JP: アイコンを設定 'EN: Set icon
        Me.Icon = My.Resources.petitmodem
        'JP: ボタンを無効化 'EN: Disable button
        StopButton.Enabled = False

        'JP: CRC表を作成 'EN: Create CRC table
        CalcCRCTable()

        'JP: タイトルを更新 'EN: Update title
        Text = Application.ProductName

        'JP: 速度を2400bpsに設定 'EN: Set speed to 2400bps
        ComboBoxSpeed.SelectedIndex = 3

        'JP: 録音波形描画用の設定 'EN: Settings for recording waveform drawing
        eyediagram = New Bitmap(256, 256)
        blackbmp = New Bitmap(256, 256)
        levelmeter = New Bitmap(256, 24)
        Using g As Graphics = Graphics.FromImage(blackbmp)
            g.Clear(Color.Black)
        End Using
        fadeattr = New Imaging.ImageAttributes
        ' Alpha is scaled to 0.1, so each fade draws black at 10% opacity and moves every pixel
        ' 10% of the way toward black.
        fadeattr.SetColorMatrix(New Imaging.ColorMatrix(New Single()() { _
                    New Single() {1.0F, 0.0F, 0.0F, 0.0F, 0.0F}, _
                    New Single() {0.0F, 1.0F, 0.0F, 0.0F, 0.0F}, _
                    New Single() {0.0F, 0.0F, 1.0F, 0.0F, 0.0F}, _
                    New Single() {0.0F, 0.0F, 0.0F, 0.1F, 0.0F}, _
                    New Single() {0.0F, 0.0F, 0.0F, 0.0F, 1.0F}}))

        PictureBox2.Image = eyediagram
        PictureBoxLevelMeter.Image = levelmeter

        'JP: 規定値を決定 'EN: Set default values
        InputDeviceID = WAVE_MAPPER
        OutputDeviceID = WAVE_MAPPER

        'JP: アイドル時に処理されるイベントを追加 'EN: Add events processed when idle
        AddHandler Application.Idle, AddressOf Application_Idle
    End Sub

    Private Sub Application_Idle(sender As Object, e As EventArgs)
    End Sub

    'JP: メッセージ処理 'EN: Process message
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = MM_WIM_DATA Then
            'JP: 録音完了メッセージの際はOnRecordを呼ぶ
            'EN: Call OnRecord at recording complete message
            OnRecord(m.WParam, m.LParam)
            ' A zero result, with no call to the base handler, marks the wave messages as handled
            ' here.
            m.Result = IntPtr.Zero
        ElseIf m.Msg = MM_WOM_DATA Then
            'JP: 再生完了メッセージの際はOnPlayを呼ぶ
            'EN: Call OnPlay at playback complete message
            OnPlay(m.WParam, m.LParam)
            m.Result = IntPtr.Zero
        Else
            'JP: 上記以外のメッセージは基本コントロールに処理
            'EN: Other message is processed by base control
            MyBase.WndProc(m)
        End If
    End Sub

    'JP: 録音完了により呼ばれる 'EN: Called by recording complete
    Public Sub OnRecord(ByVal hwi As IntPtr, ByVal whptr As IntPtr)
        ' This stays empty when neither a file nor a device is open, so sc is 0. An unknown
        ' wi_mode still throws below.
        Dim data As Byte() = New Byte() {}
        If wi_filest IsNot Nothing Then
            'JP: 録音オン
            'JP: ファイルから録音の場合 'EN: When record from file
            data = New Byte(wi_bufferbytes - 1) {}
            ' A read of 0 bytes marks the end of the file. data is then empty, so no samples are
            ' processed on this call.
            Dim rbytes As Integer = wi_filest.Read(data, 0, data.Length)
            If rbytes > 0 Then
                'JP: rbytesバイトまで録音済み
                ReDim Preserve data(rbytes - 1)
            Else
                'JP: 0バイト読み出し=EOF
                data = New Byte() {}
                wi_fileactive = False
            End If
        ElseIf wi_handle <> IntPtr.Zero Then
            'JP: 録音オン
            'JP: 録音機から録音の場合 'EN: When record from recorder
            data = New Byte(Marshal.ReadInt32(whptr, Marshal.OffsetOf(GetType(WAVEHDR), "dwBytesRecorded").ToInt32()) - 1) {}
            'JP: バッファから読み出し 'EN: Read from buffer
            Marshal.Copy(Marshal.ReadIntPtr(whptr, 0), data, 0, data.Length)
            Marshal.WriteInt32(whptr, Marshal.OffsetOf(GetType(WAVEHDR), "dwBytesRecorded").ToInt32(), 0)
            'JP: バッファを再利用できるようにする 'EN: Make the buffer reusable
            Dim mr As MMRESULT = waveInAddBuffer(hwi, whptr, CUInt(Marshal.SizeOf(GetType(WAVEHDR))))
            If mr <> MMRESULT.MMSYSERR_NOERROR Then
                'JP: エラー 'EN: Error
            End If
        End If

        'JP: データ処理 'EN: Process data
        Dim sc As Integer = data.Count \ wi_fmt.nBlockAlign
        Select Case wi_mode
            Case ModulationType.FSK75bps, ModulationType.FSK300bps_1080Hz, ModulationType.FSK300bps_1750Hz, ModulationType.FSK600bps, ModulationType.FSK1200bps
                'JP: FSK 'EN: FSK

                'JP: 速度に依存しないデータへの変換

                For n As Integer = 0 To sc - 1
                    'JP: (L+R)/2=M 'EN: (L+R)/2=M
                    Dim m As Double = 0
                    Dim vm_s As Double = 0
                    Dim vm_c As Double = 0
                    Dim v2_s As Double = 0
                    Dim v2_c As Double = 0
                    If wi_fmt.wBitsPerSample = 8 Then
                        ' 8-bit PCM is unsigned and centred on 128, while 16-bit is signed. Any
                        ' other sample width leaves m at 0.
                        m = (data(n * wi_fmt.nBlockAlign) - 128) / 128.0
                    ElseIf wi_fmt.wBitsPerSample = 16 Then
                        m = BitConverter.ToInt16(data, n * wi_fmt.nBlockAlign) / 32768.0
                    End If

                    ' This is a running power estimate with a weight of 1/2048 per sample. The
                    ' factor 2 makes a full-scale sine (mean square 0.5) read 1.0. Clamping to
                    ' [1/256, 1] limits wi_autogain to 1 through 16; for example, a level of 1/64
                    ' gives a gain of 8.
                    wi_level = (wi_level * 2047 + m * m * 2) / 2048.0
                    If wi_level > 1.0 Then
                        wi_level = 1.0
                    End If
                    If wi_level < 1 / 256.0 Then
                        wi_level = 1 / 256.0
                    End If
                    wi_autogain = 1.0 / Math.Sqrt(wi_level)

                    ' Every input sample goes through the IIR low-pass, but only every
                    ' wi_resample-th output continues. Everything after runs at nSamplesPerSec /
                    ' wi_resample, and filtering before dropping samples limits aliasing.
                    If wi_resample > 1 Then
                        'JP: ローパスをかける 'EN: Apply low-pass filter
                        Dim om As Double = -wi_iir(0) * wi_dd(0) - wi_iir(1) * wi_dd(1) + wi_iir(2) * m + wi_iir(3) * wi_dd(2) + wi_iir(4) * wi_dd(3)
                        wi_dd(3) = wi_dd(2)
                        wi_dd(2) = m
                        wi_dd(1) = wi_dd(0)
                        wi_dd(0) = om
                        m = om

                        wi_resamplecount += 1
                        If wi_resamplecount < wi_resample Then
                            Continue For
                        Else
                            wi_resamplecount = 0
                        End If
                    End If

                    ' wi_dd_1 always ends with exactly wi_fir.Count samples, newest last. On the
                    ' first call the history is filled with zeros.
                    While wi_dd_1.Count < wi_fir.Count
                        'JP: 過去の値を0で埋める 'EN: Fill pasts with 0
                        wi_dd_1.Add(0)
                    End While
                    wi_dd_1.Add(m)
                    While wi_dd_1.Count > wi_fir.Count
                        wi_dd_1.RemoveAt(0)
                    End While

                    'JP: FIRバンドパスフィルタ(f2s-fss,f2s+fss)を適用 'EN: Apply FIR bandpass filter (f2s-fss,f2s+fss)
                    v2_s = 0
                    v2_c = 0
                    vm_s = 0
                    vm_c = 0
                    ' This correlates the filtered window with the sine and cosine of both tones.
                    ' The sums of squares below give each tone's power independent of its phase.
                    For i As Integer = 0 To wi_fir.Count - 1
                        Dim fv As Double = wi_fir(i) * wi_dd_1(i)
                        vm_s += fv * Math.Sin((wi_timecount - i) * wi_omega_m)
                        vm_c += fv * Math.Cos((wi_timecount - i) * wi_omega_m)
                        v2_s += fv * Math.Sin((wi_timecount - i) * wi_omega_s)
                        v2_c += fv * Math.Cos((wi_timecount - i) * wi_omega_s)
                    Next

                    'JP: 閾値経由動的信号電力計算 
                    'EN: Dynamic signal power calculation via threshold
                    Dim dvd As Double = vm_s * vm_s + vm_c * vm_c
                    Dim dvs As Double = v2_s * v2_s + v2_c * v2_c

                    ' These peak holds decay by 0.999 per sample, halving in about 693 samples.
                    ' They scale v: with the wi_omega_m tone at its peak and no wi_omega_s tone, v
                    ' is +1, the reverse gives -1, and the 0.0001 keeps the divisor nonzero on
                    ' silence.
                    If wi_dmk < dvd Then
                        wi_dmk = dvd
                    Else
                        'JP: 0.999倍
                        'EN: Multiply 0.999
                        wi_dmk *= 0.999
                    End If

                    If wi_dsp < dvs Then
                        wi_dsp = dvs
                    Else
                        wi_dsp *= 0.999
                    End If

                    'JP: マークかスペースのVIをVQにマッピングする。VD=VM-VS,LOG=-1<=>1 
                    'EN: Map VI from mark or space to VQ. VD=VM-VS,LOG=-1<=>1
                    Dim v As Double = (dvd - dvs - wi_dmk / 2 + wi_dsp / 2) / (wi_dmk + wi_dsp + 0.0001) * 2

                    'JP: アイパターン表示 'EN: Display eye pattern
                    wi_timecount += 1
                    ' The time count wraps after one second of decimated samples so the sine
                    ' arguments stay small.
                    If wi_timecount >= wi_fmt.nSamplesPerSec / wi_resample Then
                        wi_timecount -= wi_fmt.nSamplesPerSec / wi_resample
                    End If

                    wi_bittime += 1
                    ' This is true on exactly one sample per symbol, the one that crosses the
                    ' half-symbol point. The interpolation steps back from v toward the previous
                    ' value wi_dv by the overshoot; with wi_symbolwidth 20 and wi_bittime 10.3 it
                    ' gives 0.7·v + 0.3·wi_dv.
                    If wi_bittime - 1 < wi_symbolwidth / 2 AndAlso wi_bittime >= wi_symbolwidth / 2 Then
                        'JP: データシンボル (1/2～) 
                        'JP: 半ビットエッジをgardner法で補正
                        'EN: Correct half bit edge by gardner method
                        wi_gardner_dv1 = v + (wi_dv - v) * (wi_bittime - wi_symbolwidth / 2)
                        WriteDiagram(-0.5, wi_gardner_dv1 / 2, Color.Orange)
                    ElseIf wi_bittime >= wi_symbolwidth Then
                        '1シンボル経過していればデータを確定する 
                        'EN: If one symbol from last is elapsed, determine data
                        Dim gardner_dtn As Double = v + (wi_dv - v) * (wi_bittime - wi_symbolwidth)
                        ' The Gardner error is the mid-symbol value times the change between this
                        ' decision value and the previous one, scaled by wi_symbolwidth/8. It
                        ' shifts wi_bittime, which moves where the following decisions fall.
                        wi_bittime += wi_gardner_dv1 * (gardner_dtn - wi_gardner_dv2) / 8 * wi_symbolwidth
                        wi_gardner_dv2 = gardner_dtn

                        Dim received As Boolean = False
                        Dim bit As Integer
                        If v < 0 Then
                            bit = 0 'MARK
                        Else
                            bit = 1 'SPACE
                        End If

                        ' State 0 waits for a start bit of 0, states 1 to 8 take data bits least
                        ' significant first, and state 9 waits for a stop bit of 1. A 0 where the
                        ' stop bit belongs is not an error: the state stays at 9 and the next
                        ' symbol is tested.
                        If wi_cbit = 0 Then
                            'JP: スタートビット(0)待ち
                            'EN: Wait for start bit (0)
                            If bit = 0 Then
                                'JP: スタートビットを検出
                                'EN: Start bit is detected
                                wi_data = 0
                                wi_cbit = 1
                                received = True
                            End If
                        ElseIf wi_cbit <= 8 Then
                            'JP: データ取得中 'EN: Getting data
                            wi_data += (bit << (wi_cbit - 1))
                            wi_cbit += 1
                            received = True
                        Else
                            If bit = 1 Then
                                'JP: ストップビット(1)の場合1バイトを受信完了 
                                'EN: Complete receiving byte if stop bit (1)
                                wi_recordbuf.Add(CByte(wi_data))
                                wi_cbit = 0
                                wi_data = 0
                                received = True
                            End If
                        End If

                        If received Then
                            WriteDiagram(0, gardner_dtn / 2, Color.Yellow)
                        End If

                        ' Subtracting one symbol instead of resetting to 0 keeps the fractional
                        ' overshoot and the Gardner correction.
                        wi_bittime -= wi_symbolwidth
                    End If

                    ' The bit phase is folded into (-0.5, 0.5] so the decision point sits at the
                    ' centre of the diagram.
                    Dim relbittime As Single = wi_bittime / wi_symbolwidth
                    If relbittime > 0.5 Then
                        relbittime -= 1
                    End If
                    WriteDiagram(relbittime, v / 2, Color.Red)

                    ' With 128 the fade runs on every 129th call; the PSK branch uses 1024.
                    FadeDiagram(128)
                    wi_dv = v
                Next

            Case ModulationType.PSK2400bps
                'JP: PSK 'EN: PSK
                'JP: 速度に依存しないデータへの変換 
                'EN: Convert to speed independent data
                For n As Integer = 0 To sc - 1
                    'JP: (L+R)/2=M 
                    'EN: (L+R)/2=M
                    Dim m As Double = 0
                    Dim vc As Double
                    Dim vs As Double
                    If wi_fmt.wBitsPerSample = 8 Then
                        m = (data(n * wi_fmt.nBlockAlign) - 128) / 128.0
                    ElseIf wi_fmt.wBitsPerSample = 16 Then
                        m = BitConverter.ToInt16(data, n * wi_fmt.nBlockAlign) / 32768.0
                    End If

                    wi_level = (wi_level * 2047 + m * m * 2) / 2048.0
                    If wi_level > 1.0 Then
                        wi_level = 1.0
                    End If
                    If wi_level < 1 / 256.0 Then
                        wi_level = 1 / 256.0
                    End If
                    wi_autogain = 1.0 / Math.Sqrt(wi_level)

                    m *= wi_autogain

                    vs = m * Math.Sin(wi_timecount * wi_omega_m)
                    vc = m * Math.Cos(wi_timecount * wi_omega_m)
                    wi_dc1.Add(vc)
                    wi_ds1.Add(vs)
                    ' The windows keep the last wi_fir.Count products of each component.
                    While wi_dc1.Count > wi_fir.Count 'FIという通り移動窓は0.5bit
                        wi_dc1.RemoveAt(0)
                    End While
                    While wi_ds1.Count > wi_fir.Count
                        wi_ds1.RemoveAt(0)
                    End While

                    'JP: FIRローパスフィルタ(<2400)を適用 
                    'EN: Apply FIR low-pass filter (<2400)
                    Dim dd_s As Double = 0
                    Dim dd_c As Double = 0
                    For i As Integer = 0 To wi_fir.Count - 1 'Δωによる位相ズレは無視 
                        dd_c += wi_fir(i) * wi_dc1(wi_dc1.Count - wi_fir.Count + i)
                        dd_s += wi_fir(i) * wi_ds1(wi_ds1.Count - wi_fir.Count + i)
                    Next

                    Dim pointcolor As Color = Color.Blue

                    'JP: ωは連続で更新されるが周波数誤差には影響しない(直交検波時に常に元に戻される)  
                    'EN: ω is continuously updated, which does not affect the frequency error (always reset when orthogonal detection occurs)
                    'JP: δωでは誤差が発生する。1シンボルで完全に無くさないと次に影響するので初回に必ず0に矯正する必要 
                    'EN: Errors occur with δω. Unless it is completely erased in one symbol, the next symbol is affected, so at the beginning it is necessary to correct to 0
                    wi_timecount += 1.0 - 2 * Math.PI * wi_d_omega / wi_fmt.nSamplesPerSec / wi_omega_m
                    wi_bittime += 1
                    If (wi_bittime - 1 < wi_symbolwidth / 2) AndAlso wi_bittime > wi_symbolwidth / 2 Then
                        'JP: データシンボル(1/2～) 
                        'JP: gardner法 
                        'EN: gardner method
                        Dim gardner_dvc As Double = dd_c + (wi_vc - dd_c) * (wi_bittime - wi_symbolwidth / 2)
                        Dim gardner_dvs As Double = dd_s + (wi_vs - dd_s) * (wi_bittime - wi_symbolwidth / 2)
                        ' The mid-symbol values are rotated by π/8 before they serve as the
                        ' Gardner factor.
                        wi_gardner_s1 = gardner_dvs * Math.Cos(PI / 8) + gardner_dvc * Math.Sin(PI / 8)
                        wi_gardner_c1 = gardner_dvc * Math.Cos(PI / 8) - gardner_dvs * Math.Sin(PI / 8)
                        pointcolor = Color.Aqua
                    ElseIf wi_bittime >= wi_symbolwidth Then 'JP: データ決定 
                        'EN: data determination
                        Dim gardner_dvc As Double = dd_c + (wi_vc - dd_c) * (wi_bittime - wi_symbolwidth)
                        Dim gardner_dvs As Double = dd_s + (wi_vs - dd_s) * (wi_bittime - wi_symbolwidth)
                        ' This is the same Gardner error summed over both components. The previous
                        ' decision values are kept as (c+s)/√2 and (c−s)/√2, not as raw
                        ' components.
                        wi_bittime += (wi_gardner_s1 * (gardner_dvs - wi_gardner_s2) + wi_gardner_c1 * (gardner_dvc - wi_gardner_c2)) / 8 * wi_symbolwidth
                        wi_gardner_s2 = (gardner_dvc + gardner_dvs) / Math.Sqrt(2)
                        wi_gardner_c2 = (gardner_dvc - gardner_dvs) / Math.Sqrt(2)

                        ' eighthoffset is the phase in eighths of a turn, shifted to be positive,
                        ' then reduced to its distance from the nearest eighth in (-0.5, 0.5]. For
                        ' example, fai = π/4 + 0.1 gives about 9.13, then 0.13.
                        Dim fai As Double = Math.Atan2(gardner_dvs, gardner_dvc)
                        Dim eighthoffset As Double = (fai / Math.PI / 2 + 1) * 8
                        'JP: 整数ズレがあった場合整数に戻す。+-0.5は85％なのでそのまま 
                        'EN: If there is an integer shift, restore to integer. +-0.5 is 85%, so leave as is
                        While eighthoffset > 0.5
                            eighthoffset -= 1
                        End While
                        ' This is the phase change since the previous decision, in turns, folded
                        ' into 0 to 1. For example, a change of -π/2 gives -0.25, which becomes
                        ' 0.75.
                        Dim dphase As Double = (fai - wi_lastphase) / Math.PI / 2
                        wi_lastphase = fai
                        While dphase > 1
                            dphase -= 1
                        End While
                        While dphase < 0
                            dphase += 1
                        End While
                        Dim dibit As Integer
                        Dim quadrantoffset As Double
                        ' Quadrants are centred on 1/8, 3/8, 5/8 and 7/8 turn and map to dibits 0,
                        ' 2, 3 and 1, so neighbouring quadrants differ in one bit. quadrantoffset
                        ' is the offset from the quadrant centre, in turns, and feeds the frequency
                        ' correction.
                        If dphase < 0.25 Then
                            dibit = 0 : quadrantoffset = dphase - 1.0 / 8
                        ElseIf dphase < 0.5 Then
                            dibit = 2 : quadrantoffset = dphase - 3.0 / 8
                        ElseIf dphase < 0.75 Then
                            dibit = 3 : quadrantoffset = dphase - 5.0 / 8
                        Else
                            dibit = 1 : quadrantoffset = dphase - 7.0 / 8
                        End If
                        Dim received As Boolean = False
                        ' Each PSK byte takes five dibits. The first must have a low bit of 0 (the
                        ' start bit), and its high bit becomes data bit 0. The next three fill
                        ' bits 1-2, 3-4 and 5-6. The last must have a high bit of 1 (the stop
                        ' bit), and its low bit becomes data bit 7. A last dibit with a high bit
                        ' of 0 is ignored, and the next one is tried.
                        If wi_cbit = 0 Then
                            'JP: データ1bit決定後 
                            'EN: After determining data 1 bit
                            If dibit = 0 OrElse dibit = 2 Then
                                wi_data = (dibit And 2) >> 1
                                wi_cbit = 1
                                received = True
                            End If
                        ElseIf wi_cbit < 7 Then
                            'JP: データ2bit目～7bit目 
                            'EN: Data 2 bit ～ 7 bit
                            wi_data += dibit << wi_cbit
                            wi_cbit += 2
                            received = True
                        ElseIf dibit = 2 OrElse dibit = 3 Then
                            'JP: データ8bit目 
                            'EN: Data 8 bit
                            wi_data += (dibit And 1) << 7
                            wi_recordbuf.Add(CByte(wi_data))
                            wi_cbit = 0
                            wi_data = 0
                            received = True
                        End If

                        If received Then
                            ' The frequency is corrected only after an accepted symbol: 10 times
                            ' the quadrant offset plus a small share of eighthoffset, clamped to ±7.
                            wi_d_omega += quadrantoffset * 10 + eighthoffset / 2000 '補正 
                            If wi_d_omega > 7 Then
                                wi_d_omega = 7
                            End If
                            If wi_d_omega < -7 Then
                                wi_d_omega = -7
                            End If
                            WriteDiagram(gardner_dvc * 1.5, gardner_dvs * 1.5, Color.White)
                        Else
                            pointcolor = Color.Aqua
                        End If

                        ' wi_bittime2 alternates between 0 and 1, so the PSK eye shows two symbols
                        ' across its width.
                        wi_bittime -= wi_symbolwidth
                        wi_bittime2 = (wi_bittime2 + 1) Mod 2
                        ' This keeps a large Gardner step from pushing wi_bittime below minus one
                        ' symbol.
                        If wi_bittime < -wi_symbolwidth Then
                            wi_bittime = -wi_symbolwidth
                        End If
                    End If

                    'JP: アイパターン表示 
                    'EN: Eye-pattern display
                    Dim relbittime As Single = wi_bittime / wi_symbolwidth + wi_bittime2
                    WriteDiagram(relbittime - 1, dd_s / 2 + 0.5, Color.Orange)
                    WriteDiagram(relbittime - 1, dd_c / 2 - 0.5, Color.Red)
                    WriteDiagram(dd_c * 1.5, dd_s * 1.5, pointcolor)

                    FadeDiagram(1024)

                    If wi_bittime < -wi_symbolwidth Then
                        wi_bittime = -wi_symbolwidth
                    End If
                    wi_vs = dd_s
                    wi_vc = dd_c
                Next

            Case Else
                'JP: 未定義の変調方式 
                'EN: Unknown modulation method
                Throw New Exception()
        End Select
    End Sub

    'JP: アイパターンデータ書き込み 'EN: write eye pattern data
    Private Sub WriteDiagram(ByVal x As Double, ByVal y As Double, ByVal c As Color)
        ' This maps -1 to 1 onto 0 to 256 and clamps to the bitmap; an x of -0.5 lands at column
        ' 64.
        x = x * 128 + 128
        If x < 0 Then
            x = 0
        End If
        If x > 255 Then
            x = 255
        End If
        y = y * 128 + 128
        If y < 0 Then
            y = 0
        End If
        If y > 255 Then
            y = 255
        End If
        eyediagram.SetPixel(CInt(x), CInt(y), c)
        PictureBox2.Invalidate()
    End Sub

    'JP: アイパターン消去 'EN: delete eye pattern
    Private Sub FadeDiagram(ByVal count As Integer)
        diagramcount += 1
        If diagramcount > count Then
            diagramcount = 0
            Using g As Graphics = Graphics.FromImage(eyediagram)
                g.DrawImage(blackbmp, New Rectangle(0, 0, 256, 256), 0, 0, 256, 256, GraphicsUnit.Pixel, fadeattr)
            End Using
            PictureBox2.Invalidate()
        End If
    End Sub

    'JP: フィルタテーブル作成 'EN: filter table generation
    Private Function CreateRaisedCosineFirTable(ByVal samplerate As UInteger, ByVal symbolrate As Integer, ByVal rolloff As Double) As Double()
        Dim fir As New List(Of Double)

        ' This is the centre tap, the n = 0 limit of the sinc term.
        fir.Add(1) 'なくてもよい 
        'EN: dispensable 
        Dim n As Integer = 1
        Do
            Dim sinc As Double = Math.Sin(PI * n * symbolrate / samplerate) / (PI * n * symbolrate / samplerate)
            Dim d As Double = Math.Cos(PI * n * symbolrate / samplerate * rolloff)
            Dim fn As Double = 2.0 * rolloff * n * symbolrate / samplerate

            Dim tap As Double
            ' 1 − fn² reaches zero where d does, and the formula is 0/0; in floating point d is only
            ' near zero there, so the test is on fn. π/4 · sinc is its limit there.
            If fn * fn = 1 Then
                tap = PI * sinc / 4
            Else
                tap = sinc * d / (1 - fn * fn)
            End If

            ' Taps are added in pairs around the centre, so the table is symmetric with an odd
            ' length of 2n + 1.
            fir.Insert(0, tap)
            fir.Add(tap)

            ' The loop stops only after passing one symbol of samples, once the bound 1 / (x ·
            ' (fn² − 1)) drops under 0.01. With rolloff 0 that bound is negative, so the loop ends
            ' at the first n above samplerate / symbolrate.
            If n > samplerate / symbolrate Then
                'JP: fn^2-1が0になる地点で停止する 
                'EN: stop at the point where fn ^ 2-1 becomes 0
                If 1.0 / (PI * n * symbolrate / samplerate) / (fn * fn - 1) < 0.01 Then
                    Exit Do
                End If
            End If

            n += 1
        Loop

        Return fir.ToArray()
    End Function

#End Region

End Class
