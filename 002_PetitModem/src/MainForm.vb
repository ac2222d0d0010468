' Holds the state behind the main window of a sound-card modem: designer controls, fixed and
' lazily filled filter coefficient tables, winmm wave-in and wave-out entry points, and two
' separate groups of fields for receiving (wi_) and sending (wo_). Audio flows through unmanaged
' WAVEHDR buffers owned by winmm handles. The filter tables and per-direction fields persist
' between buffer callbacks, so the demodulator and modulator can carry phase and filter history
' across buffer boundaries.
Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses elsewhere attach to these controls. The send and receive
    ''' menus each offer simplex, WAV-file and with-retry variants.
    ''' </summary>
    Friend WithEvents ReceiveSimplexButton As System.Windows.Forms.Button
    Friend WithEvents SendToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendSimplexToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendToWAVFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendWithRetryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReceiveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReceiveSimplexToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReceiveFromWAVFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReceiveWithRetryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents FileNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents InfoTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents StopButton As System.Windows.Forms.Button
    ''' <summary>
    ''' A Windows Forms timer, so its Tick runs on the UI thread and may touch controls directly.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ComboBoxSpeed As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBoxLevelMeter As System.Windows.Forms.PictureBox
    Friend WithEvents にゃんToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SettingsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InputDeviceToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OutputDeviceToolStripMenuItem As ToolStripMenuItem

    ''' <summary>
    ''' Untyped Const takes Double from Math.PI.
    ''' </summary>
    Const PI = Math.PI

#Region "定数"

    ' PictureBox1のビットマップ
    Private eyediagram As Bitmap
    ''' <summary>
    ''' Bitmaps for the picture boxes; ImageAttributes applies a colour adjustment whenever a bitmap
    ''' is drawn through it.
    ''' </summary>
    Private blackbmp As Bitmap
    Private levelmeter As Bitmap
    Private fadeattr As ImageAttributes
    Private diagramcount As Long

#End Region

#Region "入出力デバイス指定ID"

    ''' <summary>
    ''' winmm device numbers run from 0 to waveInGetNumDevs or waveOutGetNumDevs minus one;
    ''' WAVE_MAPPER (-1) instead lets winmm choose the default device.
    ''' </summary>
    Dim InputDeviceID As Integer
    Dim OutputDeviceID As Integer

#End Region

#Region "入力"

    ''' <summary>
    ''' The IIR and RRC tables are designed for this rate; changing it without regenerating them
    ''' shifts every cutoff and symbol timing.
    ''' </summary>
    Const def_samplerate As Integer = 11025

#Region "2205Hz 2次 IIR ローパスフィルタ"

    ' Butterworth, bilinear transform, fc 2205 Hz at 11025 Hz; in OnRecord's order a1, a2, b0, b1, b2
    Dim iir_lpf_11025_2205() As Double = {-0.3695273774, 0.1958157127, 0.2065720838, 0.4131441677, 0.2065720838}

#End Region


#Region "ルートレイズドコサインフィルタ"

    ''' <summary>
    ''' Root raised cosine, 1200 baud, roll-off 0.8, four symbols each side, scaled to a DC gain of 1
    ''' so that OnPlay's PSK output stays inside CShort.
    ''' </summary>
    Dim rrc_11025_1200_08() As Double = {0.0004458236, 0.00066324742, 0.00063382429, 0.00033676075, -0.00014868089, -0.00066108208, -0.0010079909, -0.0010352874, _
        -0.00069125007, -6.0770067e-05, 0.00064704932, 0.0011598296, 0.0012358474, 0.00076120625, -0.00018503024, -0.0013267959, _
        -0.0022597622, -0.0025805437, -0.0020407026, -0.00067517272, 0.0011452468, 0.0027709053, 0.0034430503, 0.0025435299, _
        -0.00013939618, -0.0042088055, -0.0085939583, -0.011666918, -0.011539999, -0.0064922086, 0.0045692772, 0.021727173, _
        0.043857792, 0.068689067, 0.093123181, 0.11376923, 0.12757673, 0.13243115, 0.12757673, 0.11376923, _
        0.093123181, 0.068689067, 0.043857792, 0.021727173, 0.0045692772, -0.0064922086, -0.011539999, -0.011666918, _
        -0.0085939583, -0.0042088055, -0.00013939618, 0.0025435299, 0.0034430503, 0.0027709053, 0.0011452468, -0.00067517272, _
        -0.0020407026, -0.0025805437, -0.0022597622, -0.0013267959, -0.00018503024, 0.00076120625, 0.0012358474, 0.0011598296, _
        0.00064704932, -6.0770067e-05, -0.00069125007, -0.0010352874, -0.0010079909, -0.00066108208, -0.00014868089, 0.00033676075, _
        0.00063382429, 0.00066324742, 0.0004458236}

    ''' <summary>
    ''' Has no initializer, so it stays Nothing until some method assigns it; indexing it earlier
    ''' throws.
    ''' </summary>
    Dim rc_11025_1200_08() As Double

    'EYEPATTERN生成用
    Dim rc_11025_1200_1() As Double = CreateRaisedCosineFirTable(11025, 1200, 1)
    ''' <summary>
    ''' Field initializers run during construction, right after the base Form constructor, so
    ''' CreateRaisedCosineFirTable must not rely on fields assigned later. At these rates a symbol
    ''' spans 11025/1200 ≈ 9.19, 11025/600 ≈ 18.4, 11025/300 = 36.75 and 2205/75 = 29.4 samples, and
    ''' 2205 is 11025 divided by 5.
    ''' </summary>
    Dim rc_11025_600_1() As Double = CreateRaisedCosineFirTable(11025, 600, 1)
    Dim rc_11025_300_1() As Double = CreateRaisedCosineFirTable(11025, 300, 1)
    Dim rc_2205_75_1() As Double = CreateRaisedCosineFirTable(2205, 75, 1)

#End Region

#Region "バンドパスフィルタ"

    ''' <summary>
    ''' The band-pass tables carry no initializer and stay Nothing until filled; each is named by
    ''' its pass-band edges in Hz.
    ''' </summary>
    Dim fir_780_1380_bpf() As Double

    Dim fir_1450_2050_bpf() As Double

    Dim fir_900_2100_bpf() As Double

    Dim fir_345_495_bpf() As Double

    Dim fir_500_2900_bpf() As Double

#End Region

#Region "1200Hzシンク点選択フィルタ"

    ''' <summary>
    ''' Like the band-pass tables above, these four stay Nothing until assigned.
    ''' </summary>
    Dim fir_1200_1300_bpf() As Double
    Dim fir_1200_2100_bpf() As Double

    Dim sinc_11025_1200_1300() As Double
    Dim sinc_11025_1200_2100() As Double

#End Region

#End Region

#Region "winmm"

    ''' <summary>
    ''' winmm requires the order open, prepare header, add buffer, start. On stop, reset returns
    ''' every queued buffer, and only then may each header be unprepared and the handle closed.
    ''' </summary>
    <DllImport("winmm.dll")>
    Public Shared Function waveInOpen(ByRef phwi As IntPtr, uDeviceID As Integer, ByRef pwfx As WAVEFORMATEX, dwCallback As IntPtr, dwCallbackInstance As IntPtr, fdwOpen As WaveInOutOpenFlags) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveInClose(hwi As IntPtr) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveInPrepareHeader(hwi As IntPtr, pwh As IntPtr, cbwh As UInteger) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveInAddBuffer(hwi As IntPtr, pwh As IntPtr, cbwh As UInteger) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveInUnprepareHeader(hwi As IntPtr, pwh As IntPtr, cbwh As UInteger) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveInStart(hwi As IntPtr) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveInStop(hwi As IntPtr) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveInReset(hwi As IntPtr) As MMRESULT
    End Function

    ''' <summary>
    ''' cbmmt must be the marshalled size of MmTime; the position is reported in whatever unit the
    ''' MmTime type field requests.
    ''' </summary>
    <DllImport("winmm.dll")>
    Public Shared Function waveInGetPosition(hwi As IntPtr, ByRef pmmt As MmTime, cbmmt As UInteger) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveInGetNumDevs() As Integer
    End Function

    ''' <summary>
    ''' Returns a plain Integer, not MMRESULT; cbwoc must equal Marshal.SizeOf of WAVEINCAPS or the
    ''' call fails.
    ''' </summary>
    <DllImport("winmm.dll")>
    Public Shared Function waveInGetDevCaps(uDeviceID As Integer, ByRef pwoc As WAVEINCAPS, cbwoc As Integer) As Integer
    End Function

    ''' <summary>
    ''' Playback follows the same contract: open, prepare, write. A buffer may be unprepared or
    ''' freed only after winmm has finished with it or after waveOutReset.
    ''' </summary>
    <DllImport("winmm.dll")>
    Public Shared Function waveOutOpen(ByRef phwo As IntPtr, uDeviceID As Integer, ByRef pwfx As WAVEFORMATEX, dwCallback As IntPtr, dwCallbackInstance As IntPtr, fdwOpen As WaveInOutOpenFlags) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveOutClose(hwo As IntPtr) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveOutPrepareHeader(hwo As IntPtr, pwh As IntPtr, cbwh As UInteger) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveOutWrite(hwo As IntPtr, pwh As IntPtr, cbwh As UInteger) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveOutUnprepareHeader(hwo As IntPtr, pwh As IntPtr, cbwh As UInteger) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveOutReset(hwo As IntPtr) As MMRESULT
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveOutGetNumDevs() As Integer
    End Function

    <DllImport("winmm.dll")>
    Public Shared Function waveOutGetDevCaps(uDeviceID As Integer, ByRef pwoc As WAVEOUTCAPS, cbwoc As Integer) As Integer
    End Function

#End Region

#Region "録音"


#Region "タイマー、録音"

    ''' <summary>
    ''' A field rather than a Const, but it holds -1, the winmm device number meaning "any suitable
    ''' device".
    ''' </summary>
    Private WAVE_MAPPER As Integer = -1

#Region "Win32 Declaration"

    ''' <summary>
    ''' Window messages winmm posts when a window handle is the callback: device opened, device
    ''' closed, and buffer returned.
    ''' </summary>
    Const MM_WIM_OPEN As Integer = &H3BE
    Const MM_WIM_CLOSE As Integer = &H3BF
    Const MM_WIM_DATA As Integer = &H3C0
    Const MM_WOM_DATA As Integer = &H3BD

#End Region

#End Region

    Dim wi_handle As IntPtr                     'waveInput handle
    Dim wi_filest As System.IO.FileStream       'Writing File Stream
    ''' <summary>
    ''' UInteger matches the 32-bit size fields of a RIFF header, so the count wraps past about 4
    ''' GiB.
    ''' </summary>
    Dim wi_filedatasize As UInteger             'Writing File Stream Current Datasize
    Dim wi_fileactive As Boolean                'このフラグがTrueならファイルへの書き込みをする
    ''' <summary>
    ''' Each pointer addresses unmanaged memory that winmm writes into; it must stay allocated and
    ''' prepared until reset and unprepare have run.
    ''' </summary>
    Dim wi_ptrs() As IntPtr                     'WAVEHDR Pointers
    Dim wi_fmt As WAVEFORMATEX                  'WAVEFORMAT for Recording
    Dim wi_mode As ModulationType

    Dim wi_resample As Integer
    ''' <summary>
    ''' For 16-bit mono at def_samplerate, one buffer is 4096 / 2 = 2048 samples, about 186 ms.
    ''' </summary>
    Const wi_bufferbytes As Integer = 4096      'バッファサイズ

    ''' <summary>
    ''' Being fields rather than locals, these receiver values (filter histories, oscillator phases,
    ''' timing-detector terms, bit assembly) persist from one input buffer to the next.
    ''' </summary>
    Dim wi_symbolwidth As Double
    Dim wi_fir As List(Of Double)
    Dim wi_iir As List(Of Double)
    Dim wi_resamplecount As Integer
    Dim wi_omega_m As Double
    Dim wi_omega_s As Double
    Dim wi_dd As List(Of Double)
    Dim wi_level As Double
    Dim wi_autogain As Double
    Dim wi_dv As Double
    Dim wi_gardner_dv1 As Double
    Dim wi_gardner_dv2 As Double
    Dim wi_dmk As Double
    Dim wi_dsp As Double
    Dim wi_ds1 As List(Of Double)
    Dim wi_dc1 As List(Of Double)
    Dim wi_ds2 As List(Of Double)
    Dim wi_dc2 As List(Of Double)
    Dim wi_timecount As Double
    Dim wi_cbit As Integer
    Dim wi_bittime As Double
    Dim wi_bittime2 As Integer
    Dim wi_data As Integer
    Dim wi_lastphase As Double
    Dim wi_recordbuf As List(Of Byte)
    Dim wi_d_omega As Double
    Dim wi_r8_1 As Double
    Dim wi_r8_2 As Double
    Dim wi_gardner_c1 As Double
    Dim wi_gardner_s1 As Double
    Dim wi_gardner_c2 As Double
    Dim wi_gardner_s2 As Double
    Dim wi_vs As Double
    Dim wi_vc As Double
    Dim wi_ted As Double
    Dim wi_fir_1 As List(Of Double)
    Dim wi_fir_2 As List(Of Double)
    Dim wi_s_1 As Double
    Dim wi_c_1 As Double
    Dim wi_mk_1 As Double
    Dim wi_sp_1 As Double
    Dim wi_dd_1 As List(Of Double)

#Region "出力"
    ''' <summary>
    ''' Send-side counterpart of the wi_ fields: a handle, a file source, headers, and modulator
    ''' phase and filter history kept across buffers.
    ''' </summary>
    Dim wo_handle As IntPtr                     'waveOutput handle
    Dim wo_filest As System.IO.FileStream       'Reading File Stream
    Dim wo_ptrs() As IntPtr                     'WAVEHDR Pointers
    Dim wo_fmt As WAVEFORMATEX                  'WAVEFORMAT for PlayBack
    Dim wo_phase As Double
    Dim wo_bittime As Double
    Dim wo_symbolwidth As Double
    Dim wo_mode As ModulationType
    Dim wo_playbuf As List(Of UShort())
    ''' <summary>
    ''' Twice the input buffer size; at 16-bit mono 11025 Hz this is 4096 samples, about 371 ms per
    ''' write.
    ''' </summary>
    Const wo_bufferbytes As Integer = 8192
    Dim wo_buf As List(Of Double)
    Dim wo_phase1 As Double
    Dim wo_phase2 As Double
    Dim wo_buf1 As List(Of Double)
    Dim wo_buf2 As List(Of Double)
    Dim wo_buf3 As List(Of Double)
    Dim wo_buf4 As List(Of Double)
    Dim wo_buf5 As List(Of Double)
    Dim wo_buf6 As List(Of Double)
#End Region

    ''' <summary>
    ''' Entries are 16 bits, so any checksum built from this table is 16 bits wide.
    ''' </summary>
    Public crctable() As UShort

#Region "初期化"
    ''' <summary>
    ''' Only packetnums is created here; the other fields start as Nothing or zero until set
    ''' elsewhere.
    ''' </summary>
    Private mode As RunModeType
    Private submode As Integer
    ''' <summary>
    ''' A DateTime stamp, separate from the Timer1 control.
    ''' </summary>
    Private timer As DateTime
    Dim bmp As Bitmap
    Private stopflag As Boolean
    Private states As StateHolder
    Private fmt As WAVEFORMATEX
    Private packetnums As New List(Of Integer)

#End Region

#End Region

End Class
