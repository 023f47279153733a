Imports System.Drawing
Imports System.Threading.Tasks

Public Class BinaryFileTests
    <Fact>
    Public Sub TypedValuesEmbeddedFileAndPictureReadBackInOrder()
        ' Each run works in a new folder under the temp path, and the folder is deleted at the
        ' end, so runs never share files.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        Dim source As String = Path.Combine(dir, "in.bin")
        ' i Mod 251 gives the values 0 to 250, so byte 251 is 0 again and the payload is not a
        ' plain 0 to 255 counter.
        Dim content(9999) As Byte
        For i As Integer = 0 To content.Length - 1
            content(i) = CByte(i Mod 251)
        Next
        File.WriteAllBytes(source, content)
        Dim picture As String = Path.Combine(dir, "p.png")
        ' A 3×2 bitmap with one red pixel lets the read-back check both the size and a single
        ' pixel colour.
        Using bmp As New Bitmap(3, 2)
            bmp.SetPixel(1, 1, Color.Red)
            bmp.Save(picture, Imaging.ImageFormat.Png)
        End Using

        Dim ms As New MemoryStream()
        ' Passing True instead (see the next test) turns ä into byte 63, while this instance must
        ' keep "Grüße" intact through a write and a read.
        Dim w As New BinaryFile.BinaryFile(ms, False)
        ' The reads below must follow this exact sequence of calls and types, because each one
        ' picks up where the previous one stopped.
        w.WriteInt16(-2) : w.WriteInt32(70000) : w.WriteInt64(1L << 40) : w.WriteSingle(1.5F)
        w.WriteDouble(2.25) : w.WriteBool(True) : w.WriteByte(200) : w.WriteString("Grüße")
        w.EmbedFile(source)
        w.EmbedFile(picture)
        w.WriteBytes(New Byte() {9, 8, 7})
        w.WriteInt32(42)

        ' Moving back to 0 lets the same object read what it has just written.
        w.Position = 0
        Assert.Equal(-2, w.ReadInt16())
        Assert.Equal(70000, w.ReadInt32())
        Assert.Equal(1L << 40, w.ReadInt64())
        Assert.Equal(1.5F, w.ReadSingle())
        Assert.Equal(2.25, w.ReadDouble())
        Assert.True(w.ReadBool())
        Assert.Equal(CByte(200), w.ReadByte())
        Assert.Equal("Grüße", w.ReadString())
        Dim target As String = Path.Combine(dir, "out.bin")
        ' RetrieveFile and RetrieveImage take the embedded pieces in the order EmbedFile stored
        ' them: the data file first, then the picture.
        w.RetrieveFile(target)
        Assert.Equal(content, File.ReadAllBytes(target))
        Dim img As Bitmap = w.RetrieveImage()
        Assert.Equal(New Size(3, 2), img.Size)
        Assert.Equal(Color.Red.ToArgb(), img.GetPixel(1, 1).ToArgb())
        Dim buf(2) As Byte
        ' ReadBytes returns how many bytes it read, here all 3 that were asked for.
        Assert.Equal(3, w.ReadBytes(buf, 3))
        Assert.Equal(New Byte() {9, 8, 7}, buf)
        ' Data after the embedded pieces is left in place.
        Assert.Equal(42, w.ReadInt32())
        ' After the last Int32 the position equals the length, which shows nothing extra was
        ' written between the pieces.
        Assert.Equal(w.Length, w.Position)
        w.Dispose()
        ' Disposing the wrapper also closes the MemoryStream it was given.
        Assert.False(ms.CanRead)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub EncodingsOffsetAndOneWayStreams()
        Dim ascii As New BinaryFile.BinaryFile(New MemoryStream(), True)
        Assert.Equal(New Byte() {63}, ascii.StringToBytes("ä"))
        Dim latin As New BinaryFile.BinaryFile(New MemoryStream(), 28591)
        Assert.Equal("ä", latin.BytesToString(New Byte() {228}, 0, 1))
        latin.WriteBytes(New Byte() {1, 2, 3, 4})
        latin.Position = 0
        latin.Offset(2)
        Assert.Equal(CByte(3), latin.ReadByte())
        latin.Offset(-2)
        Assert.Equal(CByte(2), latin.ReadByte())
        ' A read-only stream gets no writer.
        Dim ro As New BinaryFile.BinaryFile(New MemoryStream(New Byte() {1}, False), True)
        Assert.Throws(Of NullReferenceException)(Sub() ro.WriteInt32(1))
        Assert.Equal(0, New BinaryFile.BinaryFile(New MemoryStream(), True).ReadBytes(New Byte(3) {}, 4))
    End Sub

    <Fact>
    Public Sub EmbeddedDataCutShortEndsTheRead()
        Dim target As String = Path.GetTempFileName()
        ' Both retrieval paths run against the same cut-short data, and each one gets a fresh
        ' stream.
        For Each retrieve As Action(Of BinaryFile.BinaryFile) In {Sub(b) b.RetrieveFile(target), Sub(b) b.RetrieveImage()}
            Dim b As New BinaryFile.BinaryFile(New MemoryStream(), False)
            ' An Int64 of 100 followed by just 3 bytes imitates an embedded piece whose data ends
            ' early.
            b.WriteInt64(100) : b.WriteBytes(New Byte() {1, 2, 3})
            b.Position = 0
            ' Running on a task with a 5-second wait turns a read that never ends into a failed
            ' assertion instead of a hung test.
            Dim t As Task = Task.Run(Sub() retrieve(b))
            Assert.True(CType(t, IAsyncResult).AsyncWaitHandle.WaitOne(5000), "read ended")
            ' The read has to stop with EndOfStreamException, which comes back wrapped in the
            ' task's AggregateException.
            Assert.IsType(Of EndOfStreamException)(t.Exception.InnerException)
        Next
        File.Delete(target)
    End Sub
End Class
