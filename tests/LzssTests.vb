Imports Valrador.PetitCom.LZSS

''' <summary>
''' LZSS for PetitCom as a user drives it: files dropped on Form1, converted on the timer's tick,
''' results read beside the inputs.
''' </summary>
Public Class LzssTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test gets its own form and
    ''' its own empty temporary folder.
    ''' </summary>
    ReadOnly form As New Form1()
    ReadOnly dir As String = NewFolder()

    Public Sub New()
        ' Showing the form creates its window, so its timer and message handlers run whenever Pump
        ' calls Application.DoEvents on this thread.
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    ''' <summary>Raises the window's DragDrop with these files and waits for the batch.</summary>
    Private Sub Drop(ParamArray names() As String)
        ' Paths are rooted in the test's folder, which is where the converted files are written
        ' and then read back.
        Dim files = names.Select(Function(n) Path.Combine(dir, n)).ToArray()
        ' A FileDrop DataObject carries the full paths as a string array; position and key state
        ' are zero because the handler is not expected to use them.
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        ' Calling the protected OnDragDrop raises DragDrop by the same route a real drop takes,
        ' without starting a drag.
        CallMember(form, "OnDragDrop", e)
        ' The form's filenames field is Nothing once the batch has been handled, so this waits for
        ' that; the assert fails if Pump's 60 seconds run out first.
        Assert.True(Pump(Function() GetMember(form, "filenames") Is Nothing))
    End Sub

    Private Function Bytes(ByVal name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(dir, name))
    End Function

    <Fact>
    Public Sub ImageRoundTripKeepsPetitColoursAndThreshold()
        ' With the threshold at 100, alpha 99 should come back fully transparent, and alpha 100 or
        ' 255 fully opaque.
        DirectCast(GetMember(form, "AlphaThNumericUpDown"), NumericUpDown).Value = 100
        Using bmp As New Bitmap(40, 30, Imaging.PixelFormat.Format32bppArgb)
            For y = 0 To 29
                For x = 0 To 39
                    ' Alpha cycles 99, 100, 255 across the columns; red is x*7 mod 256, green y*8
                    ' (0 to 232), and blue switches from 40 to 200 at row 15.
                    bmp.SetPixel(x, y, Color.FromArgb(If(x Mod 3 = 0, 99, If(x Mod 3 = 1, 100, 255)), (x * 7) Mod 256, y * 8, If(y < 15, 40, 200)))
                Next
            Next
            bmp.Save(Path.Combine(dir, "pic.png"), Imaging.ImageFormat.Png)
        End Using
        Drop("pic.png")
        ' The second drop converts the PZG made by the first drop back into an image.
        Drop("pic.PZG")

        Using original As New Bitmap(Path.Combine(dir, "pic.png")), back As New Bitmap(Path.Combine(dir, "pic.PNG"))
            Assert.Equal(original.Size, back.Size)
            For y = 0 To 29
                For x = 0 To 39
                    ' The expected colour is the original pushed through both conversions, so
                    ' palette loss is allowed but nothing else.
                    Dim petit = CallMember(form, "ConvertToPetitColor", original.GetPixel(x, y))
                    Dim expected = DirectCast(CallMember(form, "ConvertFromPetitColor", petit), Color)
                    Assert.Equal(expected.ToArgb(), back.GetPixel(x, y).ToArgb())
                    ' For example, x = 3 has alpha 99 and must read back as 0, while x = 4 has
                    ' alpha 100 and must read back as 255.
                    Assert.Equal(If(x Mod 3 = 0, 0, 255), CInt(back.GetPixel(x, y).A))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub WhiteImageWithANoisyFootTakesTheWidestLengthFieldAndComesBack()
        ' 64 white rows grow the length field to 12 bits; the noisy foot keeps the minimum match at 3.
        Dim rnd As New Random(5)
        ' Seed 5 makes the palette and the noise the same on every run.
        Dim palette = Enumerable.Range(0, 8).Select(Function(i) Color.FromArgb(rnd.Next(256), rnd.Next(256), rnd.Next(256))).ToArray()
        Using bmp As New Bitmap(64, 66)
            For y = 0 To 65
                For x = 0 To 63
                    bmp.SetPixel(x, y, If(y < 64, Color.White, palette(rnd.Next(8))))
                Next
            Next
            bmp.Save(Path.Combine(dir, "foot.png"), Imaging.ImageFormat.Png)
        End Using
        ' Img2Pzg is called directly here, so the header can be checked before the result is
        ' dropped back.
        CallMember(form, "Img2Pzg", Path.Combine(dir, "foot.png"))
        ' Byte 13 of the output is read as the length-field width.
        Assert.Equal(12, CInt(Bytes("foot.PZG")(13)))
        Drop("foot.PZG")

        Using original As New Bitmap(Path.Combine(dir, "foot.png")), back As New Bitmap(Path.Combine(dir, "foot.PNG"))
            For x = 0 To 63
                ' Only row 65, the last noisy row, is compared.
                Dim expected = CallMember(form, "ConvertFromPetitColor", CallMember(form, "ConvertToPetitColor", original.GetPixel(x, 65)))
                Assert.Equal(DirectCast(expected, Color).ToArgb(), back.GetPixel(x, 65).ToArgb())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TextAndDataRoundTripInOneDrop()
        ' Forty identical lines containing non-ASCII characters; UTF8Encoding(False) writes no
        ' byte-order mark.
        Dim text = String.Concat(Enumerable.Repeat("PRINT ""にゃ～ん"" 10 20 30" & vbCrLf, 40)) & "END"
        File.WriteAllText(Path.Combine(dir, "prog.txt"), text, New Text.UTF8Encoding(False))
        ' The first 200 of every 500 bytes cycle through 0 to 6, which compresses well; the
        ' remaining 300 are (i*31) mod 256.
        Dim data = Enumerable.Range(0, 3000).Select(Function(i) CByte(If(i Mod 500 < 200, i Mod 7, (i * 31) Mod 256))).ToArray()
        File.WriteAllBytes(Path.Combine(dir, "map.dat"), data)

        Drop("prog.txt", "map.dat")
        Assert.True(Bytes("prog.PZT").Length < text.Length)
        Assert.True(Bytes("map.PDA").Length < data.Length)
        Drop("prog.PZT", "map.PDA")

        ' Whole files are compared byte for byte, so the encoding, the CRLFs and the final "END"
        ' with no newline must all survive.
        Assert.Equal(Bytes("prog.txt"), Bytes("prog.TXT"))
        Assert.Equal(data, Bytes("map.DAT"))
    End Sub

    <Fact>
    Public Sub OtherExtensionShowsItsErrorAndTheBatchGoesOn()
        File.WriteAllText(Path.Combine(dir, "notes.xyz"), "x")
        File.WriteAllBytes(Path.Combine(dir, "a.dat"), {1, 2, 3, 1, 2, 3, 1, 2, 3})
        ' Answer starts its timer before the drop, because the modal box opens inside Drop, and
        ' only the DoEvents calls in Pump let the timer fire.
        Dim shown = Answer("OK")
        Drop("notes.xyz", "a.dat")

        Assert.Contains(shown, Function(t) t.Contains("unsupported extension"))
        ' a.dat was still converted after the error for notes.xyz.
        Assert.True(File.Exists(Path.Combine(dir, "a.PDA")))
    End Sub

    <Fact>
    Public Sub CancelAtOverwritePromptLeavesTheFile()
        File.WriteAllBytes(Path.Combine(dir, "b.dat"), {5, 5, 5, 5, 5, 5})
        File.WriteAllBytes(Path.Combine(dir, "b.PDA"), {42})
        Dim shown = Answer("Cancel")
        Drop("b.dat")

        Assert.Contains(shown, Function(t) t.Contains("b.PDA is exists. Overwrite?"))
        ' The old one-byte file is untouched.
        Assert.Equal({CByte(42)}, Bytes("b.PDA"))
    End Sub

    <Fact>
    Public Sub AboutNamesTheProgramAndExitEndsIt()
        Dim about = RunAboutAndExit("ValradorPetitComLZSS.exe")
        Assert.Contains("LZSS for PetitCom 1.0.0", about)
        Assert.Contains("Copyright (C) Valrador", about)
    End Sub

    Private Function RoundTrip(ByVal data As Byte(), ByVal windowBits As Integer, ByVal lengthBits As Integer) As Byte()
        ' The minimum-match argument is fixed at 3 for every round trip.
        Dim packed = CallMember(form, "LZ", data.ToList(), windowBits, lengthBits, 3)
        Return DirectCast(CallMember(form, "UnLZ", packed, windowBits, lengthBits), List(Of Byte)).ToArray()
    End Function

    <Fact>
    Public Sub RunOverlappingItsOwnSourceComesBack()
        ' 83 bytes: 9, forty 7s, then forty-two bytes of 1,2 pairs. Each run is longer than its
        ' distance (1 and 2), so decoding copies bytes it has just written.
        Dim data = {CByte(9)}.Concat(Enumerable.Repeat(CByte(7), 40)).Concat({CByte(1), CByte(2)}).Concat(Enumerable.Repeat(New Byte() {1, 2}, 20).SelectMany(Function(b) b)).ToArray()
        Assert.Equal(data, RoundTrip(data, 10, 5))
    End Sub

    <Fact>
    Public Sub MatchAtTheWindowsFarEdgeComesBack()
        ' PDA's 1024-byte window: the repeat lies exactly 1024 bytes back, the largest distance.
        Dim head(1023) As Byte
        ' Call is needed because a VB statement cannot begin with New.
        Call New Random(5).NextBytes(head)
        ' 1064 bytes, whose last 40 repeat the first 40 exactly 1024 bytes back; 10 window bits
        ' give that 1024-byte window.
        Dim data = head.Concat(head.Take(40)).ToArray()
        Assert.Equal(data, RoundTrip(data, 10, 5))
    End Sub

    <Fact>
    Public Sub InputShorterThanFourBytesComesBack()
        ' Two bytes are fewer than the minimum match of 3, so they can only be stored as literals.
        Assert.Equal(New Byte() {200, 3}, RoundTrip(New Byte() {200, 3}, 12, 5))
    End Sub
End Class
