''' <summary>
''' PetitModem through MainForm's own Start and Process methods and its timer, with the save
''' dialog answered as a user would.
''' </summary>
Public Class PetitModemTests
    Implements IDisposable

    ''' <summary>
    ''' Each form created by NewModem is kept here so that Dispose can close all of them after the
    ''' test, along with their timers and devices.
    ''' </summary>
    ReadOnly forms As New List(Of PetitModem.MainForm)
    ReadOnly dir As String = NewFolder()
    ReadOnly saveDir As String = NewFolder()
    ''' <summary>
    ''' The file to transfer is 300 bytes, which is one full 256-byte packet and a 44-byte
    ''' remainder. Each byte is (i·37 + i\7) Mod 256. For example, i = 7 gives 259 + 1 = 260, which
    ''' becomes 4. The Mod keeps every value inside CByte's range.
    ''' </summary>
    ReadOnly original As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte((i * 37 + i \ 7) Mod 256)).ToArray()

    Public Sub Dispose() Implements IDisposable.Dispose
        forms.ForEach(Sub(f) f.Close())
    End Sub

    Private Function NewModem(ByVal speed As Integer) As PetitModem.MainForm
        Dim f As New PetitModem.MainForm()
        f.Show()
        ' The speed argument is an index into the combo box, not a baud rate. The theories pair
        ' index 2 with 1200, 3 with 2400 and 4 with 75.
        DirectCast(GetMember(f, "ComboBoxSpeed"), ComboBox).SelectedIndex = speed
        ' Pointing the save dialog at its own folder keeps received files apart from the source
        ' folder, so the tests read back only what the modem saved.
        DirectCast(GetMember(f, "SaveFileDialog1"), SaveFileDialog).InitialDirectory = saveDir
        forms.Add(f)
        Return f
    End Function

    Private Function Idle(ByVal f As PetitModem.MainForm) As Boolean
        ' Mode 0 is treated as idle, and the waits in these tests end when it is reached.
        Return CInt(GetMember(f, "mode")) = 0
    End Function

    Private Function SendToWav(ByVal modem As PetitModem.MainForm, ByVal wavName As String) As String
        Dim source = Path.Combine(dir, "data.bin")
        File.WriteAllBytes(source, original)
        ' Another program holds the file open for reading only.
        Using held As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' The handle is released as soon as the start call returns, before Pump lets the timer
            ' run the rest of the send.
            CallMember(modem, "StartSendToWAVFile", source)
        End Using
        ' The WAV is expected beside the source file, named after the file and the rate.
        Assert.True(Pump(Function() Idle(modem)))
        Return Path.Combine(dir, wavName)
    End Function

    ''' <summary>Receives the WAV, saves at the dialog, and returns the dialog's texts.</summary>
    Private Function ReceiveWav(ByVal modem As PetitModem.MainForm, ByVal wav As String) As List(Of String)
        ' The answer is registered before reception starts so that the save dialog is handled
        ' whenever it appears during the pump.
        Dim shown = Answer("Save")
        CallMember(modem, "StartReceiveFromWAVFile", wav)
        ' The limit of 300 here is larger than the default used when sending, since decoding the
        ' WAV can take longer.
        Assert.True(Pump(Function() Idle(modem), 300))
        Return shown
    End Function

    <Theory>
    <InlineData(2, "1200", "data.bin")>
    <InlineData(4, "75", "test")>
    <InlineData(3, "2400", "data.bin")>
    Public Sub WavRoundTripGivesBackTheFile(ByVal speed As Integer, ByVal rate As String, ByVal offered As String)
        Dim modem = NewModem(speed)
        Dim wav = SendToWav(modem, "data.bin." & rate & ".wav")
        Dim shown = ReceiveWav(modem, wav)

        ' The dialog must offer the expected name. At 75 baud that name is "test", not the source
        ' file's name.
        Assert.Contains(offered, shown)
        Assert.Equal(original, File.ReadAllBytes(Path.Combine(saveDir, offered)))
    End Sub

    <Fact>
    Public Sub WavCutShortOffersWhatArrivedAsPartial()
        Dim modem = NewModem(2)
        Dim wav = SendToWav(modem, "data.bin.1200.wav")
        Dim whole = File.ReadAllBytes(wav)
        ' Packet 1 ends at 72% of the signal, packet 2 at 86%.
        File.WriteAllBytes(wav, whole.Take(CInt(whole.Length * 0.79)).ToArray())
        Dim shown = ReceiveWav(modem, wav)

        Assert.Contains("data.bin.partial", shown)
        ' Only the first 256 bytes, from the one intact packet, are expected in the partial file.
        Assert.Equal(original.Take(256), File.ReadAllBytes(Path.Combine(saveDir, "data.bin.partial")))
    End Sub

    <Fact>
    Public Sub PacketFailingItsCrcIsCountedAndNotTaken()
        Dim modem = NewModem(3)
        Dim stateType = GetType(PetitModem.MainForm).GetNestedType("StateHolder", BindingFlags.NonPublic)
        Dim sender = Activator.CreateInstance(stateType, True)
        SetMember(sender, "filename", "data.bin")
        SetMember(sender, "filesize", 300L)
        Dim initial = CallMember(modem, "CreateInitialPacket", sender, 256, 4)
        ' The data packet is packet number 1 and carries the first 256 bytes, built with the same
        ' 256 and 4 arguments as the initial packet.
        Dim packet = DirectCast(CallMember(modem, "CreateDataPacket", 1, original.Take(256).ToArray(), 256, 4, sender), Byte())
        ' ToArray copies the packet, so the undamaged packet is still available for the final
        ' check.
        Dim damaged = packet.ToArray()
        ' XOR 1 flips the lowest bit of one byte inside the packet, which is enough to make its
        ' CRC fail.
        damaged(100) = CByte(damaged(100) Xor 1)

        Dim receiver = Activator.CreateInstance(stateType, True)
        SetMember(receiver, "filesize", -1L)
        SetMember(receiver, "crcdef", &HFFFFUS)
        ' The initial packet must be taken first, returning 0, before data packets are judged.
        Assert.Equal(0, CallMember(modem, "AnalyzeDataPacket", initial, 256, receiver))
        Assert.Equal(-1, CallMember(modem, "AnalyzeDataPacket", damaged, 256, receiver))
        Assert.Equal(1, GetMember(receiver, "totalerrors"))
        Assert.Equal(0, GetMember(receiver, "receivebytes"))
        ' The failed packet leaves entry 1 marked False and adds nothing to receivebytes.
        Assert.False(DirectCast(GetMember(receiver, "packets"), Dictionary(Of Integer, Boolean))(1))

        ' The intact copy of the same packet is then accepted as packet 1, showing that the
        ' earlier failure did not block it.
        Assert.Equal(1, CallMember(modem, "AnalyzeDataPacket", packet, 256, receiver))
        Assert.Equal(256, GetMember(receiver, "receivebytes"))
    End Sub

    <Fact>
    Public Sub RaisedCosineTapWhereItsDenominatorIsZeroTakesItsLimit()
        ' At 9600 Hz and 1200 baud with roll-off 1, 1 - fn² is exactly zero at tap 4.
        Dim fir = DirectCast(CallMember(NewModem(3), "CreateRaisedCosineFirTable", 9600UI, 1200, 1.0), Double())
        Assert.All(fir, Sub(tap) Assert.False(Double.IsInfinity(tap) OrElse Double.IsNaN(tap)))
        ' The centre tap is taken to be at index Length \ 2. The tap four places past it must
        ' equal the limit 0.5 to 12 decimal places.
        Assert.Equal(0.5, fir(fir.Length \ 2 + 4), 12)
    End Sub

    <Fact>
    Public Sub AboutNamesTheProgramAndExitEndsIt()
        Dim about = RunAboutAndExit("PetitModem.exe")
        Assert.Contains("PetitModem 1.0.0", about)
        Assert.Contains("Copyright (C) PetitModem", about)
    End Sub

    ''' <summary>Chooses a device through the Settings menu's own handlers.</summary>
    Private Sub PickDevice(ByVal modem As PetitModem.MainForm, ByVal menu As String, ByVal id As Integer)
        ' The Settings menu's opening handler runs before the submenu's handler, as it would when
        ' a user opens the menus.
        CallMember(modem, "SettingsToolStripMenuItem_DropDownOpening", modem, EventArgs.Empty)
        CallMember(modem, menu & "ToolStripMenuItem_DropDownOpening", modem, EventArgs.Empty)
        Dim item = DirectCast(GetMember(modem, menu & "ToolStripMenuItem"), ToolStripMenuItem)
        ' Each device item carries its id in Tag, and the item whose Tag matches is clicked.
        item.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) CInt(i.Tag) = id).PerformClick()
    End Sub

    ''' <summary>
    ''' Two modems on the stand-in's cables: the sender's output is the receiver's input and the
    ''' receiver's output the sender's input. Returns the file to send.
    ''' </summary>
    Private Function Cabled(ByVal speed As Integer, ByRef sender As PetitModem.MainForm, ByRef receiver As PetitModem.MainForm) As String
        ' A new cable folder is set before the forms are created, so each test's modems share
        ' cables only with each other.
        Environment.SetEnvironmentVariable("WINMM_CABLE_DIR", NewFolder())
        sender = NewModem(speed)
        receiver = NewModem(speed)
        ' Cable 1 carries the sender's output to the receiver's input, and cable 2 carries the
        ' receiver's output back to the sender.
        PickDevice(sender, "OutputDevice", 1)
        PickDevice(receiver, "InputDevice", 1)
        PickDevice(receiver, "OutputDevice", 2)
        PickDevice(sender, "InputDevice", 2)
        Dim source = Path.Combine(dir, "data.bin")
        File.WriteAllBytes(source, original)
        Return source
    End Function

    ''' <summary>Send Simplex to Receive Simplex, and Send w/ ARQ to Receive w/ ARQ.</summary>
    <Theory>
    <InlineData("Simplex")>
    <InlineData("WithRetry")>
    Public Sub TransferOverTheCablesGivesBackTheFileAndBothSidesEnd(ByVal kind As String)
        Dim sender As PetitModem.MainForm = Nothing, receiver As PetitModem.MainForm = Nothing
        Dim source = Cabled(3, sender, receiver)
        Dim shown = Answer("Save")
        ' The receiver starts first so that it is listening before the sender's signal begins.
        CallMember(receiver, "StartReceive" & kind)
        Using held As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read)
            CallMember(sender, "StartSend" & kind, source)
        End Using
        ' The test waits until both sides return to mode 0. For the retrying kind, that requires
        ' the sender to hear the receiver's replies over cable 2.
        Assert.True(Pump(Function() Idle(sender) AndAlso Idle(receiver), 180))

        Assert.Contains("data.bin", shown)
        Assert.Equal(original, File.ReadAllBytes(Path.Combine(saveDir, "data.bin")))
    End Sub

    <Fact>
    Public Sub StopDuringReceiveSimplexOffersWhatArrivedAsPartial()
        Dim sender As PetitModem.MainForm = Nothing, receiver As PetitModem.MainForm = Nothing
        Dim source = Cabled(3, sender, receiver)
        CallMember(receiver, "StartReceiveSimplex")
        CallMember(sender, "StartSendSimplex", source)
        ' Waiting until receivebytes is positive means at least one packet has been taken before
        ' the stop.
        Assert.True(Pump(Function() CInt(GetMember(GetMember(receiver, "states"), "receivebytes")) > 0, 60))
        ' The answer is set just before Stop, because stopping the receiver brings up the save
        ' dialog for the partial file.
        Dim shown = Answer("Save")
        ' The receiver is stopped before the sender so that nothing more arrives after the first
        ' packet.
        DirectCast(GetMember(receiver, "StopButton"), Button).PerformClick()
        DirectCast(GetMember(sender, "StopButton"), Button).PerformClick()
        Assert.True(Pump(Function() Idle(sender) AndAlso Idle(receiver)))

        Assert.Contains("data.bin.partial", shown)
        Assert.Equal(original.Take(256), File.ReadAllBytes(Path.Combine(saveDir, "data.bin.partial")))
    End Sub
End Class
