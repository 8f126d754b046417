' Decodes a CD+G subcode byte stream into a 300 by 216 grid of 4-bit palette indexes and turns
' that grid into a 32-bit ARGB bitmap. Data enters through LoadFile or LoadBytes, which both end
' in Reset. RenderToTime then replays 24-byte packets in order up to the packet for a playback
' time, and hands each one to a Process routine that edits Pixels, Palette or TransparencyValues.
' CreateBitmap reads those three arrays into one bitmap, and Dispose frees that bitmap. State is
' only built forward, so seeking backwards resets and replays from packet zero.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class CdgRenderer
    Implements IDisposable

    Private Const CanvasWidth As Integer = 300
    Private Const CanvasHeight As Integer = 216
    ''' <summary>
    ''' At 300 packets of 24 bytes per second, one second of track takes 7200 bytes.
    ''' </summary>
    Private Const PacketSize As Integer = 24
    Private Const PacketsPerSecond As Integer = 300
    ''' <summary>
    ''' A packet is a graphics packet only when the low six bits of its first byte equal 9. Any
    ''' other packet is skipped.
    ''' </summary>
    Private Const CdgCommand As Integer = 9
    ''' <summary>
    ''' Keeps the low six bits of a byte. It masks the command byte and also every 6-bit data value
    ''' in a packet.
    ''' </summary>
    Private Const CommandMask As Integer = 63
    Private Const InstructionMemoryPreset As Integer = 1
    Private Const InstructionBorderPreset As Integer = 2
    Private Const InstructionTileBlockNormal As Integer = 6
    Private Const InstructionScrollPreset As Integer = 20
    Private Const InstructionScrollCopy As Integer = 24
    Private Const InstructionDefineTransparentColor As Integer = 28
    Private Const InstructionLoadColorTableLow As Integer = 30
    Private Const InstructionLoadColorTableHigh As Integer = 31
    Private Const InstructionTileBlockXor As Integer = 38

    Private CdgData As Byte()
    ''' <summary>
    ''' Indexed as (x, y). Each cell holds a palette index, and CreateBitmap uses only its low four
    ''' bits.
    ''' </summary>
    Private Pixels(CanvasWidth - 1, CanvasHeight - 1) As Byte
    Private Palette(15) As Color
    Private ReadOnly LyricsBitmap As New Bitmap(CanvasWidth, CanvasHeight, PixelFormat.Format32bppArgb)
    ''' <summary>
    ''' Packets below this index have already been applied to the canvas, so forward rendering
    ''' carries on from here.
    ''' </summary>
    Private NextPacketIndex As Integer
    ''' <summary>
    ''' One 6-bit value per palette entry. CreateBitmap maps 0 to opaque and 63 to fully
    ''' transparent.
    ''' </summary>
    Private TransparencyValues(15) As Byte

    Friend ReadOnly Property TrackBytes As Byte()
        Get
            Return Me.CdgData
        End Get
    End Property

    ''' <summary>
    ''' Unlike LoadFile, this does no length check. An array shorter than one packet leaves HasTrack
    ''' False, so RenderToTime returns False without decoding.
    ''' </summary>
    Friend Sub LoadBytes(data As Byte())
        Me.CdgData = data
        Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        LyricsBitmap.Dispose()
    End Sub

    Public ReadOnly Property HasTrack As Boolean
        Get
            Return Me.CdgData IsNot Nothing AndAlso Me.CdgData.Length >= PacketSize
        End Get
    End Property

    Public Sub New()
        Reset()
    End Sub

    Public Sub LoadFile(CdgPath As String)
        If String.IsNullOrWhiteSpace(CdgPath) Then
            Throw New ArgumentException("The CDG filename is missing.")
        End If
        If Not IO.File.Exists(CdgPath) Then Throw New IO.FileNotFoundException("The matching CDG file could not be found.", CdgPath)

        Me.CdgData = IO.File.ReadAllBytes(CdgPath)
        ' Throwing here skips Reset, so the canvas and packet cursor keep their previous state.
        If Me.CdgData.Length < PacketSize Then Throw New IO.InvalidDataException("The selected CDG file does not contain any usable packets.")
        Reset()
    End Sub

    Public Sub ClearTrack()
        Me.CdgData = Nothing
        Reset()
    End Sub

    ''' <summary>
    ''' Returns the decoder to the start of a track: packet cursor 0, all palette entries black and
    ''' opaque, and every pixel set to index 0.
    ''' </summary>
    Public Sub Reset()
        NextPacketIndex = 0

        For ColorIndex = 0 To 15
            Me.Palette(ColorIndex) = Color.Black
            Me.TransparencyValues(ColorIndex) = 0
        Next

        FillCanvas(0)
    End Sub

    Public Function RenderToTime(PlaybackTime As TimeSpan) As Boolean
        If Not Me.HasTrack Then Return False

        ' The target is exclusive. At 2.5 s, 2.5 × 300 = 750, so packets 0 to 749 are applied.
        ' Floor holds a packet back until its time is fully reached.
        Dim TargetPacketIndex As Integer = CInt(Math.Floor(PlaybackTime.TotalSeconds * PacketsPerSecond))
        ' A trailing partial packet is ignored. For example, 1000 bytes give 41 packets, and the
        ' last 16 bytes are never read.
        Dim MaxPacketIndex As Integer = Me.CdgData.Length \ PacketSize
        If TargetPacketIndex > MaxPacketIndex Then TargetPacketIndex = MaxPacketIndex

        ' A backwards seek always counts as a change because Reset clears the canvas before the
        ' replay.
        Dim CanvasChanged As Boolean = TargetPacketIndex < NextPacketIndex
        If CanvasChanged Then Reset()

        While NextPacketIndex < TargetPacketIndex
            ' Only recognized graphics instructions mark the canvas as changed. Skipped packets
            ' still advance the cursor.
            If ProcessPacket(NextPacketIndex) Then CanvasChanged = True
            NextPacketIndex += 1
        End While

        Return CanvasChanged
    End Function

    Public Function CreateBitmap() As Bitmap
        Dim bits As Rectangle = New Rectangle(0, 0, CanvasWidth, CanvasHeight)
        Dim bmData As BitmapData = LyricsBitmap.LockBits(bits, ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Try
            ' The buffer is sized from Stride because a row may be padded past 300 × 4 bytes.
            ' Padding bytes stay zero and are copied in the same single Marshal.Copy.
            Dim pixelBuffer(bmData.Stride * CanvasHeight - 1) As Byte

            For y As Integer = 0 To CanvasHeight - 1
                Dim rowOffset As Integer = y * bmData.Stride

                For x As Integer = 0 To CanvasWidth - 1
                    Dim colorIndex As Integer = Pixels(x, y) And 15 ' Mask off unused bits.
                    Dim RGBcolor As Color = Palette(colorIndex)
                    ' Format32bppArgb stores each pixel in memory as blue, green, red, alpha,
                    ' which is the order of the next four writes.
                    Dim pixelOffset As Integer = rowOffset + (x * 4)

                    pixelBuffer(pixelOffset) = RGBcolor.B
                    pixelBuffer(pixelOffset + 1) = RGBcolor.G
                    pixelBuffer(pixelOffset + 2) = RGBcolor.R

                    Dim transparency As Integer = Me.TransparencyValues(colorIndex) And CommandMask
                    ' The 6-bit transparency is scaled to 0–255 and inverted. For example, 32
                    ' gives 32 × 255 / 63 ≈ 129.5, which CInt rounds to 130, so alpha is 125.
                    Dim alphaValue As Integer = 255 - CInt(transparency * 255 / 63) 'Convert to GDI .NET Alpha

                    pixelBuffer(pixelOffset + 3) = CByte(alphaValue)
                Next
            Next

            Marshal.Copy(pixelBuffer, 0, bmData.Scan0, pixelBuffer.Length)
        Finally
            ' Unlocking in Finally keeps the bitmap usable even if filling the buffer throws.
            LyricsBitmap.UnlockBits(bmData)
        End Try

        ' The same Bitmap instance is returned on every call and is overwritten by the next call.
        Return LyricsBitmap
    End Function

    Private Function ProcessPacket(PacketIndex As Integer) As Boolean
        Dim offset As Integer = PacketIndex * PacketSize
        If (Me.CdgData(offset) And CommandMask) <> CdgCommand Then Return False

        Dim instruction As Integer = Me.CdgData(offset + 1) And CommandMask
        Dim packetData(15) As Byte
        ' Only bytes 4 to 19 of the packet, 16 bytes, reach the instruction handlers. Bytes 2, 3
        ' and 20 to 23 are not read.
        Array.Copy(Me.CdgData, offset + 4, packetData, 0, packetData.Length)

        ' Each recognized instruction reports True so that RenderToTime knows to redraw. An
        ' unknown instruction changes nothing and reports False.
        Select Case instruction
            Case InstructionMemoryPreset
                ProcessMemoryPreset(packetData)
                Return True
            Case InstructionBorderPreset
                ProcessBorderPreset(packetData)
                Return True
            Case InstructionTileBlockNormal
                ProcessTileBlock(packetData, False)
                Return True
            Case InstructionTileBlockXor
                ProcessTileBlock(packetData, True)
                Return True
            Case InstructionScrollPreset
                ProcessScroll(packetData, False)
                Return True
            Case InstructionScrollCopy
                ProcessScroll(packetData, True)
                Return True
            Case InstructionDefineTransparentColor
                ProcessDefineTransparency(packetData)
                Return True
            Case InstructionLoadColorTableLow
                ProcessLoadColorTable(packetData, 0)
                Return True
            Case InstructionLoadColorTableHigh
                ProcessLoadColorTable(packetData, 8)
                Return True
            Case Else
                Return False
        End Select
    End Function
    Private Sub ProcessDefineTransparency(PacketData As Byte())
        For i = 0 To 15
            ' Data byte i sets the transparency of palette entry i.
            TransparencyValues(i) = PacketData(i) And CommandMask
        Next
    End Sub
#Region "Advanced Instructions"
    Private Sub ProcessMemoryPreset(PacketData As Byte())
        Dim colorIndex As Byte = PacketData(0) And &HF
        Dim repeat As Byte = PacketData(1) And &HF

        ' Only the packet with repeat 0 fills the canvas. Copies with repeat 1 to 15 would produce
        ' the same fill, so they are ignored.
        If repeat = 0 Then FillCanvas(colorIndex)
    End Sub

    Private Sub ProcessBorderPreset(PacketData As Byte())
        Dim colorIndex As Byte = PacketData(0) And &HF

        ' Fill top and bottom borders
        For x As Integer = 0 To CanvasWidth - 1
            ' The border is 12 rows at the top (0–11) and bottom (204–215) and 6 columns at the
            ' left (0–5) and right (294–299). The area inside is left unchanged.
            For y As Integer = 0 To 11
                Pixels(x, y) = colorIndex
            Next
            For y As Integer = 204 To CanvasHeight - 1
                Pixels(x, y) = colorIndex
            Next
        Next

        ' Fill left and right borders
        For y As Integer = 12 To 203
            For x As Integer = 0 To 5
                Pixels(x, y) = colorIndex
            Next
            For x As Integer = 294 To CanvasWidth - 1
                Pixels(x, y) = colorIndex
            Next
        Next
    End Sub

    Private Sub ProcessTileBlock(PacketData As Byte(), UseXor As Boolean)
        Dim colorIndex0 As Byte = PacketData(0) And &HF
        Dim colorIndex1 As Byte = PacketData(1) And &HF
        ' Tiles are 6 pixels wide and 12 high. For example, row 3 and column field 10 place the
        ' tile at x 60, y 36.
        Dim row As Integer = PacketData(2) And &H1F
        Dim col As Integer = (PacketData(3) And CommandMask) * 6
        Dim baseY As Integer = row * 12
        Dim baseX As Integer = col

        ' A tile that would extend past the canvas is dropped whole. This accepts column fields 0
        ' to 49 (x up to 294) and rows 0 to 17 (y up to 204).
        If col < 0 OrElse col + 5 >= CanvasWidth Then Return
        If baseY < 0 OrElse baseY + 11 >= CanvasHeight Then Return

        For y As Integer = 0 To 11
            Dim rowBits As Integer = PacketData(4 + y) And CommandMask
            For x As Integer = 0 To 5
                ' Bit 5 is the leftmost pixel of the tile row and bit 0 the rightmost. A set bit
                ' picks colorIndex1.
                Dim bitMask As Integer = 1 << (5 - x)
                Dim ColorByte As Byte = If((rowBits And bitMask) <> 0, colorIndex1, colorIndex0)

                If UseXor Then
                    ' Both operands are 4-bit indexes, so the XOR result is also a valid palette
                    ' index.
                    Pixels(baseX + x, baseY + y) = Pixels(baseX + x, baseY + y) Xor ColorByte
                Else
                    Pixels(baseX + x, baseY + y) = ColorByte
                End If
            Next
        Next
    End Sub

    Private Sub ProcessLoadColorTable(PacketData As Byte(), PaletteStartIndex As Integer)
        For i As Integer = 0 To 7
            Dim hi As Integer = PacketData(i * 2) And CommandMask
            Dim lo As Integer = PacketData(i * 2 + 1) And CommandMask
            ' Two 6-bit bytes form a 12-bit colour with 4 bits each for red, green and blue. For
            ' example, hi 60 and lo 15 give 3855 (0xF0F), which is r 255, g 0, b 255.
            Dim value As Integer = (hi << 6) Or lo

            ' Multiplying by 17 maps 0–15 evenly onto 0–255.
            Dim r As Integer = ((value >> 8) And 15) * 17
            Dim g As Integer = ((value >> 4) And 15) * 17
            Dim b As Integer = (value And 15) * 17

            ' The low table instruction fills entries 0 to 7, and the high one fills entries 8 to
            ' 15.
            Palette(PaletteStartIndex + i) = Color.FromArgb(r, g, b)
        Next
    End Sub

    Private Sub ProcessScroll(PacketData As Byte(), CopyPixels As Boolean)
        Dim colorIndex As Byte = PacketData(0) And &HF

        Dim hinshot As Integer = PacketData(1) And CommandMask
        Dim vinshot As Integer = PacketData(2) And CommandMask

        ' Only bits 4 and 5 are read. A value of 1 shifts right or down, 2 shifts left or up, and
        ' 0 or 3 gives no shift on that axis.
        Dim horizontalScroll As Integer = (hinshot And 48) >> 4
        Dim verticalScroll As Integer = (vinshot And 48) >> 4

        ' Horizontal scrolling.
        If horizontalScroll = 1 Then
            ' The horizontal shift is done before the vertical one, so the vertical pass works on
            ' the already shifted canvas.
            ShiftRight(colorIndex, CopyPixels)
        ElseIf horizontalScroll = 2 Then
            ShiftLeft(colorIndex, CopyPixels)
        End If

        ' Vertical scrolling.
        If verticalScroll = 1 Then
            ShiftDown(colorIndex, CopyPixels)
        ElseIf verticalScroll = 2 Then
            ShiftUp(colorIndex, CopyPixels)
        End If
    End Sub

    Private Sub ShiftRight(FillColor As Byte, CopyPixels As Boolean)
        ' The copy keeps the pre-shift pixels as the source. Shifting in place would read cells
        ' that were already overwritten.
        Dim OldPixels As Byte(,) = CType(Pixels.Clone(), Byte(,))
        For y = 0 To CanvasHeight - 1
            For x = 0 To CanvasWidth - 1
                Dim SourceX As Integer = x - 6
                If SourceX >= 0 Then
                    Pixels(x, y) = OldPixels(SourceX, y)
                ElseIf CopyPixels Then
                    ' In copy mode, columns pushed off the right edge come back on the left. For
                    ' example, x 0 takes old x 294.
                    Pixels(x, y) = OldPixels(CanvasWidth + SourceX, y)
                Else
                    ' In preset mode, the 6 uncovered columns are filled with the packet's colour.
                    Pixels(x, y) = FillColor
                End If
            Next
        Next
    End Sub

    Private Sub ShiftLeft(FillColor As Byte, CopyPixels As Boolean)
        Dim OldPixels As Byte(,) = CType(Pixels.Clone(), Byte(,))
        For y = 0 To CanvasHeight - 1
            For x = 0 To CanvasWidth - 1
                Dim SourceX As Integer = x + 6
                If SourceX < CanvasWidth Then
                    Pixels(x, y) = OldPixels(SourceX, y)
                ElseIf CopyPixels Then
                    ' In copy mode, x 294 takes old x 0, wrapping the left edge round to the
                    ' right.
                    Pixels(x, y) = OldPixels(SourceX - CanvasWidth, y)
                Else
                    Pixels(x, y) = FillColor
                End If
            Next
        Next
    End Sub

    Private Sub ShiftDown(FillColor As Byte, CopyPixels As Boolean)
        Dim OldPixels As Byte(,) = CType(Pixels.Clone(), Byte(,))
        For y = 0 To CanvasHeight - 1
            For x = 0 To CanvasWidth - 1
                ' Vertical scrolls move 12 rows. In copy mode, rows 0 to 11 take old rows 204 to
                ' 215.
                Dim SourceY As Integer = y - 12
                If SourceY >= 0 Then
                    Pixels(x, y) = OldPixels(x, SourceY)
                ElseIf CopyPixels Then
                    Pixels(x, y) = OldPixels(x, CanvasHeight + SourceY)
                Else
                    Pixels(x, y) = FillColor
                End If
            Next
        Next
    End Sub

    Private Sub ShiftUp(FillColor As Byte, CopyPixels As Boolean)
        Dim OldPixels As Byte(,) = CType(Pixels.Clone(), Byte(,))
        For y = 0 To CanvasHeight - 1
            For x = 0 To CanvasWidth - 1
                Dim SourceY As Integer = y + 12
                If SourceY < CanvasHeight Then
                    Pixels(x, y) = OldPixels(x, SourceY)
                ElseIf CopyPixels Then
                    ' In copy mode, rows 204 to 215 take old rows 0 to 11.
                    Pixels(x, y) = OldPixels(x, SourceY - CanvasHeight)
                Else
                    Pixels(x, y) = FillColor
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Shared by Reset, which fills with index 0, and by the memory preset, which fills with the
    ''' packet's colour.
    ''' </summary>
    Private Sub FillCanvas(ColorIndex As Byte)
        For y As Integer = 0 To CanvasHeight - 1
            For x As Integer = 0 To CanvasWidth - 1
                Me.Pixels(x, y) = ColorIndex
            Next
        Next
    End Sub
#End Region
End Class
