' Converts dropped files between ordinary formats and LZSS-compressed formats: images to and from
' .PZG, text to and from .PZT (stored as UTF-16), and raw data to and from headerless .PDA. A drop
' stores the file list in filenames and starts Timer1, and the tick runs Create, which sends each
' file to one converter according to its extension. The image and text encoders pack their data
' into bytes and run LZ repeatedly to pick the match-length width and minimum match that give the
' smallest output. They then confirm that UnLZ restores the input exactly and write a small header
' followed by the stream. The decoders read the header back, pass the rest to UnLZ and rebuild the
' image or text.
Imports System.IO
Imports System.Text

Public Class Form1
#Region "Form_operation"
    ''' <summary>
    ''' Files from the latest drop. While this is not Nothing, a batch is pending or being
    ''' converted, and both drag handlers refuse new drops until Timer1_Tick clears it.
    ''' </summary>
    Dim filenames() As String
    '--- Drag&Drop ------------------------------------------------
    Private Sub Form1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        ' A batch is still pending, so this drop is refused.
        If filenames IsNot Nothing Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        ' Only file lists are accepted; any other dropped data is ignored.
        If e.Data.GetDataPresent(DataFormats.FileDrop) = False Then
            Exit Sub
        End If
        filenames = e.Data.GetData(DataFormats.FileDrop)
        ' An empty list is treated as no drop, so later drops are still accepted; the timer still
        ' starts, but its tick then does nothing.
        If filenames.Length = 0 Then
            filenames = Nothing
        End If
        ' The conversion runs from the timer tick after this handler returns, not inside the drop
        ' event.
        Timer1.Start()
    End Sub

    '--- Drag&Drop ------------------------------------------------
    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' Shows the no-drop cursor while an earlier batch is pending, matching the check in
        ' Form1_DragDrop.
        If filenames IsNot Nothing Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    '--- Exit -----------------------------------------------------
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    '--- About ----------------------------------------------------
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim aboutform As AboutForm
        aboutform = New AboutForm()
        aboutform.ShowDialog(Me)
    End Sub

    '--- Once run -------------------------------------------------
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is stopped first so each drop runs only once. filenames is cleared only after
        ' Create returns, which keeps drops blocked for the whole batch.
        Timer1.Stop()

        If filenames IsNot Nothing Then
            Create()
            filenames = Nothing
        End If
    End Sub
#End Region
#Region "Util"
    '--- RGB888 -> RGB555A ----------------------------------------
    ' A: >=AlphaThNumericUpDown is 1(opaque)
    '    else is 0(transparent)
    Private Function ConvertToPetitColor(ByVal c As Color) As UInt16

        ' Packs 5 bits per channel as RRRRRGGGGGBBBBBA, keeping the top bits of each channel. For
        ' example, R=255, G=128, B=0 with alpha at or above the threshold gives 0xF800 Or 0x400 Or
        ' 1 = 0xFC01.
        If c.A >= AlphaThNumericUpDown.Value Then
            Return CUShort((CUShort(c.R >> 3) << 11) Or (CUShort(c.G >> 3) << 6) Or (CUShort(c.B >> 3) << 1) Or 1)
        Else
            Return CUShort((CUShort(c.R >> 3) << 11) Or (CUShort(c.G >> 3) << 6) Or (CUShort(c.B >> 3) << 1) Or 0)
        End If
    End Function

    Private Function ConvertFromPetitColor(ByVal c As UInt16) As Color
        ' Reverses ConvertToPetitColor: the alpha bit becomes 0 or 255, and each 5-bit channel
        ' moves back to the top of a byte with zero low bits. So 0xFC01 gives A=255, R=248, G=128,
        ' B=0, and a channel value of 255 never comes back exactly.
        Return Color.FromArgb((c And 1) * 255, (c And &HF800) >> 8, (c And &H7C0) >> 3, (c And &H3E) << 2)
    End Function

    '--- LZSS -----------------------------------------------------
    ' windowsize_bits and maxmatchsize_bits as Long note[bit]
    Private Function LZ(ByVal buf As List(Of Byte), ByVal windowsize_bits As Integer, ByVal maxmatchsize_bits As Integer, ByVal mincompresssize As Integer) As List(Of Byte)
        ' The output is a bit stream of tokens. A token is either a 0 flag bit followed by 8
        ' literal bits, or a 1 flag bit followed by distance-1 in windowsize_bits bits and
        ' length-1 in maxmatchsize_bits bits; UnLZ reads the same layout. The match width may not
        ' exceed the window width.
        If maxmatchsize_bits < 1 OrElse windowsize_bits < 1 OrElse mincompresssize < 0 Then
            Throw New Exception()
        End If
        If maxmatchsize_bits > windowsize_bits Then
            Throw New Exception()
        End If

        Dim windowsize, maxmatchsize As Integer, ret As New List(Of Byte), bits As UInt32
        Dim bitpos As Integer, p As Integer
        ' Distances run from 1 to windowsize and lengths from 1 to maxmatchsize, so storing each
        ' value minus one fits its field exactly.
        windowsize = 1 << windowsize_bits
        maxmatchsize = 1 << maxmatchsize_bits

        ' bits holds pending output and bitpos counts its valid low bits. After each drain fewer
        ' than 8 bits remain, so 7 leftover bits plus a 1+12+12-bit token (the widest the callers
        ' use) still fit in 32 bits.
        bits = 0 : bitpos = 0 : p = 0
        While p < buf.Count
            Dim maxmatchpos As Integer, maxmatchlen As Integer
            ' Every distance back to windowsize is tried and the longest match is kept. On a tie
            ' the shortest distance wins, because only a strictly longer match replaces the
            ' current one. For buf = A B A B A at p = 2, distance 1 matches nothing and distance 2
            ' matches 3 bytes.
            maxmatchlen = -1 : maxmatchpos = -1
            ' search dictionalies form window
            For i As Integer = 1 To windowsize
                ' i: match_dist
                ' j: match_len
                ' too old; outside of slide window
                ' strict condition ( p - i + j < 0 )
                If p < i Then Exit For
                Dim j As Integer
                j = 0
                ' The compared source may run into the bytes being matched (j can exceed i), so
                ' the run A A A A is found from p = 1 at distance 1 with length 3. UnLZ copies
                ' byte by byte to reproduce this.
                While p + j < buf.Count AndAlso buf(p - i + j) = buf(p + j)
                    j += 1
                    ' maxmatchsize is the longest length the field can hold, so the search stops
                    ' as soon as it is reached.
                    If j >= maxmatchsize Then
                        maxmatchlen = j
                        maxmatchpos = i
                        Exit For
                    End If
                End While
                ' This is reached only when this distance's match stopped short of maxmatchsize.
                If j > maxmatchlen Then
                    maxmatchlen = j
                    maxmatchpos = i
                End If
            Next

            ' At p = 0 no distance is tried and maxmatchlen stays -1, so the first byte is always
            ' a literal for any non-negative minimum.
            If Not (maxmatchlen >= mincompresssize) Then
                ' isn't able to comppress
                bits = bits Or CByte(0 << (bitpos And 7))
                ' The literal flag is a 0 bit, which the accumulator already holds above bitpos,
                ' so only the position advances before the 8 data bits are placed.
                bitpos += 1
                bits = bits Or CUInt(buf(p)) << bitpos
                bitpos += 8
                p += 1
            Else
                ' LZSS:
                ' match_dist is 1-origin; 0 = no-match
                ' ----------------------------------------------
                '  "The offset was stored in a 12-bit field but 
                '   length was only stored in a 4-bit field as
                '   length+2.  A value of 0x00 in the offset field
                '   is taken to mean end of compressed data."[1]
                ' ----------------------------------------------
                ' [1] http://en.wikipedia.org/wiki/Lempel-Ziv-Storer-Szymanski
                '
                ' so, I didn't use value of offset 0 for position data.
                bits = bits Or (1UI << bitpos)
                ' The distance is stored minus one, so a stored 0 means distance 1. In the A B A B
                ' A example the token is flag 1, then 1 in 12 bits, then 2 in the length field.
                bitpos += 1
                bits = bits Or CUInt(maxmatchpos - 1) << bitpos
                bitpos += windowsize_bits
                bits = bits Or CUInt(maxmatchlen - 1) << bitpos
                bitpos += maxmatchsize_bits
                p += maxmatchlen
            End If

            ' Whole bytes leave from the low end, so each output byte holds its earliest bits in
            ' its lowest positions.
            While bitpos >= 8
                ret.Add(CByte(bits And &HFFUI))
                bits >>= 8
                bitpos -= 8
            End While
        End While

        ' Flush
        While bitpos > 0
            ' Pads the last partial byte with zero bits; the stream records no bit count.
            ret.Add(CByte(bits And &HFFUI))
            bits >>= 8
            bitpos -= 8
        End While

        Return ret
    End Function

    '--- LineDiff -------------------------------------------------
    Private Function LineDiff(ByVal buf As List(Of Byte), ByVal linewidth As Integer) As List(Of Byte)
        ' Replaces each byte with its difference from the byte linewidth positions earlier, modulo
        ' 256, and leaves the first linewidth bytes unchanged. For example, 7 below 10 gives (7 -
        ' 10) And &HFF = 253.
        Dim ret As New List(Of Byte)
        For i As Integer = 0 To buf.Count - 1
            If i < linewidth Then
                ret.Add(buf(i))
            Else
                ret.Add(CByte((CInt(buf(i)) - buf(i - linewidth)) And &HFF))
            End If
        Next
        Return ret
    End Function

    '--- RUNL16 ---------------------------------------------------
    Private Function RUNL16(ByVal buf As List(Of Byte)) As List(Of Byte)
        ' Reads the buffer as little-endian 16-bit values and writes triples of low byte, high
        ' byte and a count of repeats after the first, capped at 255. For example, the values 5,
        ' 5, 5, 9 give 5,0,2 then 9,0,0.
        Dim runlen As Integer = -1, ret As New List(Of Byte), p As Integer
        Dim data As UInt16 = 0, current As UInt16 = 0

        p = 0
        ' Starting at -1 means the first comparison, against itself, raises runlen to 0.
        runlen = -1
        data = buf(p) + (CUShort(buf(p + 1)) << 8)
        While p < buf.Count
            current = buf(p) + (CUShort(buf(p + 1)) << 8)
            ' A run of 257 equal values becomes a count of 255, followed by a new triple with
            ' count 0.
            If current = data AndAlso runlen < 255 Then
                runlen += 1
            Else
                ret.Add(CByte(data And &HFFUS))
                ret.Add(CByte(data >> 8))
                ret.Add(CByte(runlen))
                runlen = 0
                data = current
            End If
            p += 2
        End While
        ' The last run is still open when the loop ends, so it is written here.
        ret.Add(CByte(data And &HFFUS))
        ret.Add(CByte(data >> 8))
        ret.Add(CByte(runlen))
        Return ret
    End Function

    '--- UnLZ -----------------------------------------------------
    Private Function UnLZ(ByVal buf As List(Of Byte), ByVal windowsize_bits As Integer, ByVal maxmatchsize_bits As Integer) As List(Of Byte)
        ' Decodes the stream made by LZ. The window and match widths are not stored in the stream,
        ' so the caller must pass the same widths that were used to encode it.
        Dim bits As UInt32
        Dim windowsize, p, maxmatchsize As Integer, ret As New List(Of Byte), bitpos As Integer

        windowsize = 1 << windowsize_bits
        maxmatchsize = 1 << maxmatchsize_bits

        bits = 0
        ' Preloads up to four bytes into a 32-bit accumulator. p is the index of the highest byte
        ' loaded, so the byte at the low end has index p - 3.
        If buf.Count > 0 Then bits = buf(0)
        If buf.Count > 1 Then bits = bits Or CUInt(buf(1)) << 8
        If buf.Count > 2 Then bits = bits Or CUInt(buf(2)) << 16
        If buf.Count > 3 Then bits = bits Or CUInt(buf(3)) << 24
        p = 3
        bitpos = 0
        ' This equals p - 3 < buf.Count - 1, so decoding continues while the low-end byte comes
        ' before the last input byte.
        While p < buf.Count + 2
            Dim bit As Integer
            bit = (bits >> bitpos) And 1
            bitpos += 1
            ' The flag bit chooses between a literal and a back-reference, as LZ wrote it.
            If bit = 0 Then
                ' RAW: 8bit
                Dim c As Byte
                c = (bits >> bitpos) And &HFF
                bitpos += 8
                ret.Add(c)
            Else
                ' Length; sliding: 12bit
                Dim match_dist, match_len As Integer
                ' Adding 1 back undoes LZ's minus-one storage. A distance field of 1 with a length
                ' field of 2 means: copy 3 bytes starting 2 back.
                match_dist = CInt((bits >> bitpos) And ((CUInt(windowsize) - 1UI))) + 1
                bitpos += windowsize_bits
                match_len = CInt((bits >> bitpos) And ((CUInt(maxmatchsize) - 1UI))) + 1
                bitpos += maxmatchsize_bits
                Dim f As Integer
                ' Copying one byte at a time lets an overlapping match reread bytes it has just
                ' added. With ret = A B, distance 2 and length 3 append A, B, A.
                f = ret.Count - match_dist
                For u As Integer = 0 To match_len - 1
                    ret.Add(ret(f + u))
                Next
            End If

            ' Each fully consumed byte is shifted out and the next input byte enters at the top;
            ' past the end nothing is loaded, so zero bits are read.
            While bitpos >= 8
                p += 1
                bitpos -= 8
                bits = bits >> 8
                If p < buf.Count Then
                    bits = bits Or CUInt(buf(p)) << 24
                End If
            End While
        End While
        Return ret
    End Function
#End Region
#Region "Create_and_Write"
    Private Sub Create()

        ' Each file is handled separately: an error or unknown extension shows the exception text,
        ' and the loop moves on to the next file.
        Cursor = Cursors.WaitCursor
        For i As Integer = 0 To filenames.Length - 1
            Try
                Dim fext As String
                ' The extension is upper-cased so matching ignores case.
                fext = Path.GetExtension(filenames(i)).ToUpperInvariant()
                Select Case fext
                    Case ".BMP", ".PNG", ".JPG", ".GIF", ".EMF", ".WMF"
                        Img2Pzg(filenames(i))
                    Case ".PZG"
                        Pzg2Png(filenames(i))
                    Case ".TXT"
                        Txt2Pzt(filenames(i))
                    Case ".PZT"
                        Pzt2Txt(filenames(i))
                    Case ".DAT"
                        Dat2Pda(filenames(i))
                    Case ".PDA"
                        Pda2Dat(filenames(i))
                    Case Else
                        Throw New Exception("unsupported extension")
                End Select
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
            End Try

        Next
        Cursor = Cursors.Default
    End Sub

    Private Sub Img2Pzg(ByVal filename As String)
        Dim name As String
        ' The output goes beside the source, with the .PZG extension.
        name = Path.GetDirectoryName(filename) & "\" & Path.GetFileNameWithoutExtension(filename) & ".PZG"

        Using bmp As New Bitmap(filename)
            Dim buf As New List(Of Byte)
            Dim overwrite_flag As Boolean
            Dim default_matchsize_bits, default_mincompresssize As Integer
            Dim c As UInt16, buf_lz As List(Of Byte), buf_lz_p1, buf_lz_m1 As List(Of Byte)
            ' Original
            c = 0
            ' Pixels are stored row by row, two bytes each, low byte first.
            For y As Integer = 0 To bmp.Height - 1
                For x As Integer = 0 To bmp.Width - 1
                    c = ConvertToPetitColor(bmp.GetPixel(x, y))
                    buf.Add(CByte(c And &HFF))
                    buf.Add(CByte(c >> 8))
                Next
            Next

            ' Greedy search with the window fixed at 12 bits. Starting at 5 bits, the match-length
            ' width moves one step in whichever direction first gives a smaller stream, and keeps
            ' moving while the stream shrinks.
            default_matchsize_bits = 5
            default_mincompresssize = 3
            buf_lz = LZ(buf, 12, default_matchsize_bits, default_mincompresssize)
            buf_lz_p1 = LZ(buf, 12, default_matchsize_bits + 1, default_mincompresssize)
            If buf_lz_p1.Count < buf_lz.Count Then
                Do While buf_lz_p1.Count < buf_lz.Count
                    default_matchsize_bits += 1
                    buf_lz = buf_lz_p1
                    ' Stops at 12 bits, the window width, because LZ rejects a match width above
                    ' the window.
                    If default_matchsize_bits >= 12 Then
                        Exit Do
                    End If
                    buf_lz_p1 = LZ(buf, 12, default_matchsize_bits + 1, default_mincompresssize)
                Loop
            Else
                buf_lz_m1 = LZ(buf, 12, default_matchsize_bits - 1, default_mincompresssize)
                Do While buf_lz_m1.Count < buf_lz.Count
                    default_matchsize_bits -= 1
                    ' Stops before trying a width below 1, which LZ rejects.
                    If default_matchsize_bits <= 1 Then
                        Exit Do
                    End If
                    buf_lz = buf_lz_m1
                    buf_lz_m1 = LZ(buf, 12, default_matchsize_bits - 1, default_mincompresssize)
                Loop
            End If

            ' The same search for the minimum match length, starting at 3 with the width now
            ' fixed. The minimum is not written to the header because decoding needs only the flag
            ' bits.
            buf_lz_p1 = LZ(buf, 12, default_matchsize_bits, default_mincompresssize + 1)
            If buf_lz_p1.Count < buf_lz.Count Then
                Do While buf_lz_p1.Count < buf_lz.Count
                    default_mincompresssize += 1
                    If default_mincompresssize > 1024 Then
                        Exit Do
                    End If
                    buf_lz = buf_lz_p1
                    buf_lz_p1 = LZ(buf, 12, default_matchsize_bits, default_mincompresssize + 1)
                Loop
            Else
                buf_lz_m1 = LZ(buf, 12, default_matchsize_bits, default_mincompresssize - 1)
                Do While buf_lz_m1.Count < buf_lz.Count
                    default_mincompresssize -= 1
                    If default_mincompresssize <= 1 Then
                        Exit Sub
                    End If
                    buf_lz = buf_lz_m1
                    buf_lz_m1 = LZ(buf, 12, default_matchsize_bits, default_mincompresssize - 1)
                Loop
            End If

            Dim buf_unlz As List(Of Byte)
            ' Round-trip check: the chosen stream must decode to exactly the pixel bytes,
            ' otherwise an exception stops this file before anything is written.
            buf_unlz = UnLZ(buf_lz, 12, default_matchsize_bits)

            If buf.Count <> buf_unlz.Count Then
                Throw New Exception
            End If

            For p As Integer = 0 To buf.Count - 1
                If buf(p) <> buf_unlz(p) Then
                    Throw New Exception
                End If
            Next

            overwrite_flag = True
            ' An existing output file is replaced only if the user answers OK.
            If File.Exists(name) Then
                overwrite_flag = MessageBox.Show(name & " is exists. Overwrite?", "Overwrite Prompt", MessageBoxButtons.OKCancel) = DialogResult.OK
            End If

            If overwrite_flag = True Then
                Using bw As New BinaryWriter(New FileStream(name, FileMode.Create))
                    ' Header: signature Int32, version 1, height, width, window bits, match bits
                    ' and a 16-bit zero, 16 bytes in all, little-endian as BinaryWriter writes
                    ' them. Pzg2Png reads them in the same order.
                    bw.Write(&H505A473A) ' PZG
                    bw.Write(1UI)          ' Ver
                    bw.Write(CUShort(bmp.Height))
                    bw.Write(CUShort(bmp.Width))
                    bw.Write(CByte(12))
                    bw.Write(CByte(default_matchsize_bits))
                    bw.Write(0US)
                    For g As Integer = 0 To buf_lz.Count - 1
                        bw.Write(buf_lz(g))
                    Next
                End Using
            End If
        End Using
    End Sub

    Private Sub Pzg2Png(ByVal filename As String)
        Dim name As String
        name = Path.Combine(Path.GetDirectoryName(filename), Path.GetFileNameWithoutExtension(filename) & ".PNG")

        Dim w, h As UInt16, buf_lz As List(Of Byte)

        Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
            Using br As New BinaryReader(fs)
                ' Checks the signature and version that Img2Pzg writes; height comes before width.
                If br.ReadInt32 <> &H505A473A Then ' PZG
                    Throw New Exception("unsupported file")
                End If
                If br.ReadUInt32 <> 1UI Then ' Ver
                    Throw New Exception("unsupported file")
                End If
                h = br.ReadUInt16 ' height
                w = br.ReadUInt16 ' width
                Dim windowsize_bits, maxmatchsize_bits As Byte, length As UInt16
                ' The widths come from the header and are passed straight to UnLZ.
                windowsize_bits = br.ReadByte
                maxmatchsize_bits = br.ReadByte
                ' This 16-bit field is read to step past it; the compressed stream starts after
                ' it.
                length = br.ReadUInt16

                Dim buf_lz_long As New List(Of Byte)
                ' Everything after the 16-byte header is the compressed stream.
                Do While br.BaseStream.Position < br.BaseStream.Length
                    buf_lz_long.Add(br.ReadByte)
                Loop
                buf_lz = UnLZ(buf_lz_long, windowsize_bits, maxmatchsize_bits)
            End Using
        End Using
        Using bmp As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
            Dim pp As Integer, c As UInt16
            pp = 0
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    ' Each pixel takes two decoded bytes, low byte first. If the data runs out,
                    ' the remaining pixels stay as the new bitmap created them.
                    If pp >= buf_lz.Count Then Exit For
                    c = buf_lz(pp) + buf_lz(pp + 1) * 256US
                    bmp.SetPixel(x, y, ConvertFromPetitColor(c))
                    pp += 2
                Next
            Next
            Dim overwrite_flag As Boolean
            overwrite_flag = True
            If File.Exists(name) Then
                overwrite_flag = MessageBox.Show(name & " is exists. Overwrite?", "Overwrite Prompt", MessageBoxButtons.OKCancel) = DialogResult.OK
            End If

            If overwrite_flag = True Then
                ' PNG keeps the 0 or 255 alpha produced by ConvertFromPetitColor.
                bmp.Save(name, System.Drawing.Imaging.ImageFormat.Png)
            End If
        End Using
    End Sub

    Private Sub Txt2Pzt(ByVal filename As String)
        Dim name As String
        name = Path.GetDirectoryName(filename) & "\" & Path.GetFileNameWithoutExtension(filename) & ".PZT"

        Dim txt As String
        ' StreamReader detects the source encoding (UTF-8 unless a byte-order mark says
        ' otherwise). The text is then stored as UTF-16 little-endian, two bytes per char.
        Using sr As New StreamReader(filename)
            txt = sr.ReadToEnd
        End Using

        Dim buf As New List(Of Byte)
        buf.AddRange(Encoding.Unicode.GetBytes(txt))

        Dim default_matchsize_bits, default_mincompresssize As Integer
        Dim buf_lz As List(Of Byte), buf_lz_p1 As List(Of Byte), buf_lz_m1 As List(Of Byte)
        ' The same greedy search as Img2Pzg: first the match-length width, then the minimum match
        ' length, with the window fixed at 12 bits.
        default_matchsize_bits = 5
        default_mincompresssize = 3
        buf_lz = LZ(buf, 12, default_matchsize_bits, default_mincompresssize)
        buf_lz_p1 = LZ(buf, 12, default_matchsize_bits + 1, default_mincompresssize)
        If buf_lz_p1.Count < buf_lz.Count Then
            Do While buf_lz_p1.Count < buf_lz.Count
                default_matchsize_bits += 1
                buf_lz = buf_lz_p1
                If default_matchsize_bits >= 12 Then
                    Exit Do
                End If
                buf_lz_p1 = LZ(buf, 12, default_matchsize_bits + 1, default_mincompresssize)
            Loop
        Else
            buf_lz_m1 = LZ(buf, 12, default_matchsize_bits - 1, default_mincompresssize)
            Do While buf_lz_m1.Count < buf_lz.Count
                default_matchsize_bits -= 1
                buf_lz = buf_lz_m1
                buf_lz_m1 = LZ(buf, 12, default_matchsize_bits - 1, default_mincompresssize)
            Loop
        End If

        buf_lz_p1 = LZ(buf, 12, default_matchsize_bits, default_mincompresssize + 1)
        If buf_lz_p1.Count < buf_lz.Count Then
            Do While buf_lz_p1.Count < buf_lz.Count
                default_mincompresssize += 1
                buf_lz = buf_lz_p1
                buf_lz_p1 = LZ(buf, 12, default_matchsize_bits, default_mincompresssize + 1)
            Loop
        Else
            buf_lz_m1 = LZ(buf, 12, default_matchsize_bits, default_mincompresssize - 1)
            Do While buf_lz_m1.Count < buf_lz.Count
                default_mincompresssize -= 1
                buf_lz = buf_lz_m1
                buf_lz_m1 = LZ(buf, 12, default_matchsize_bits, default_mincompresssize - 1)
            Loop
        End If

        Dim buf_unlz As List(Of Byte)
        ' The encoded text must decode back to the same bytes before the file is written.
        buf_unlz = UnLZ(buf_lz, 12, default_matchsize_bits)

        If buf.Count <> buf_unlz.Count Then
            Throw New Exception
        End If

        For p As Integer = 0 To buf.Count - 1
            If buf(p) <> buf_unlz(p) Then
                Throw New Exception
            End If
        Next

        '--------------------------------------------------
        Dim overwrite_flag As Boolean
        overwrite_flag = True
        If File.Exists(name) Then
            overwrite_flag = MessageBox.Show(name & " is exists. Overwrite?", "Overwrite Prompt", MessageBoxButtons.OKCancel) = DialogResult.OK
        End If

        If overwrite_flag = True Then
            Using bw As New BinaryWriter(New FileStream(name, FileMode.Create))
                bw.Write(&H505A543A) ' PZT
                bw.Write(1UI)          ' Ver
                ' The header stores the char count, not the byte count, in the slot where PZG has
                ' height and width; Pzt2Txt uses it to trim the decoded text.
                bw.Write(CUInt(txt.Length))
                bw.Write(CByte(12))
                bw.Write(CByte(default_matchsize_bits))
                bw.Write(0US)
                For g As Integer = 0 To buf_lz.Count - 1
                    bw.Write(buf_lz(g))
                Next
            End Using
        End If
    End Sub

    Private Sub Pzt2Txt(ByVal filename As String)
        Dim name As String
        name = Path.GetDirectoryName(filename) & "\" & Path.GetFileNameWithoutExtension(filename) & ".TXT"

        Dim len As UInt32, buf_lz As List(Of Byte)

        Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
            Using br As New BinaryReader(fs)
                If br.ReadInt32 <> &H505A543A Then ' PZT
                    Throw New Exception("unsupported file")
                End If
                If br.ReadUInt32 <> 1UI Then ' Ver
                    Throw New Exception("unsupported file")
                End If
                ' The char count written by Txt2Pzt, used below to cut the decoded string.
                len = br.ReadUInt32 ' text length
                Dim windowsize_bits, maxmatchsize_bits As Byte, length As UInt16
                windowsize_bits = br.ReadByte
                maxmatchsize_bits = br.ReadByte
                length = br.ReadUInt16

                Dim buf_lz_long As New List(Of Byte)
                Do While br.BaseStream.Position < br.BaseStream.Length
                    buf_lz_long.Add(br.ReadByte)
                Loop
                buf_lz = UnLZ(buf_lz_long, windowsize_bits, maxmatchsize_bits)

            End Using
        End Using


        Dim txt As String
        ' Trims to the stored char count, dropping anything decoded past the text; a count larger
        ' than the decoded text makes Substring throw.
        txt = Encoding.Unicode.GetString(buf_lz.ToArray).Substring(0, CInt(len))
        Dim overwrite_flag As Boolean
        overwrite_flag = True
        If File.Exists(name) Then
            overwrite_flag = MessageBox.Show(name & " is exists. Overwrite?", "Overwrite Prompt", MessageBoxButtons.OKCancel) = DialogResult.OK
        End If

        If overwrite_flag = True Then
            ' StreamWriter writes UTF-8, so the output encoding may differ from the source file's.
            Using sw As New StreamWriter(name)
                sw.Write(txt)
            End Using
        End If
    End Sub

    Private Sub Pda2Dat(ByVal filename As String)
        Dim name As String
        name = Path.GetDirectoryName(filename) & "\" & Path.GetFileNameWithoutExtension(filename) & ".DAT"

        Dim buf_lz As List(Of Byte)
        Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
            Using br As New BinaryReader(fs)

                Dim buf_lz_long As New List(Of Byte)
                Dim windowsize_bits, maxmatchsize_bits As Byte
                ' PDA files have no header: the whole file is LZ data with a fixed 10-bit window
                ' and 5-bit match width, the same widths Dat2Pda encodes with.
                windowsize_bits = 10
                maxmatchsize_bits = 5
                Do While br.BaseStream.Position < br.BaseStream.Length
                    buf_lz_long.Add(br.ReadByte)
                Loop
                buf_lz = UnLZ(buf_lz_long, windowsize_bits, maxmatchsize_bits)

            End Using
        End Using

        Dim overwrite_flag As Boolean
        overwrite_flag = True
        If File.Exists(name) Then
            overwrite_flag = MessageBox.Show(name & " is exists. Overwrite?", "Overwrite Prompt", MessageBoxButtons.OKCancel) = DialogResult.OK
        End If

        If overwrite_flag = True Then
            Using fs As New FileStream(name, FileMode.Create)
                ' The decoded bytes are written out unchanged.
                fs.Write(buf_lz.ToArray, 0, buf_lz.Count)
            End Using
        End If
    End Sub

    Private Sub Dat2Pda(ByVal filename As String)
        Dim name As String
        name = Path.GetDirectoryName(filename) & "\" & Path.GetFileNameWithoutExtension(filename) & ".PDA"

        Dim buf_lz As List(Of Byte)
        Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
            Using br As New BinaryReader(fs)

                Dim buf As New List(Of Byte)
                Dim windowsize_bits, maxmatchsize_bits As Byte
                windowsize_bits = 10
                maxmatchsize_bits = 5
                Do While br.BaseStream.Position < br.BaseStream.Length
                    buf.Add(br.ReadByte)
                Loop
                ' Uses a fixed minimum match of 3 with no parameter search or round-trip check,
                ' and writes the bare stream.
                buf_lz = LZ(buf, windowsize_bits, maxmatchsize_bits, 3)

            End Using
        End Using

        Dim overwrite_flag As Boolean
        overwrite_flag = True
        If File.Exists(name) Then
            overwrite_flag = MessageBox.Show(name & " is exists. Overwrite?", "Overwrite Prompt", MessageBoxButtons.OKCancel) = DialogResult.OK
        End If

        If overwrite_flag = True Then
            Using fs As New FileStream(name, FileMode.Create)
                fs.Write(buf_lz.ToArray, 0, buf_lz.Count)
            End Using
        End If
    End Sub

#End Region
End Class
