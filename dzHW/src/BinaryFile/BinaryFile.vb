' Wraps a caller-supplied stream in a BinaryWriter and a BinaryReader that share one text
' encoding, so typed values, length-prefixed strings and raw bytes can be written and read back at
' the stream's current position. Typed calls go through the reader and writer, while raw byte
' calls, embedded files and images use the stream directly. All of them move the same position, so
' values must be read back in the order they were written. Embedded files and images share one
' layout: an Int64 byte count followed by that many raw bytes. Dispose closes the reader, the
' writer and the stream, so the stream belongs to this object once passed in.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports System.Drawing

#End Region

Namespace BinaryFile
    Public Class BinaryFile
        Implements IDisposable


#Region "Fields"

        ''' <summary>
        ''' bw exists only if the stream reported CanWrite at construction, and br only if it
        ''' reported CanRead; on a one-way stream the calls for the other direction meet Nothing and
        ''' fail.
        ''' </summary>
        Private bw As BinaryWriter
        Private br As BinaryReader
        ''' <summary>
        ''' Shared by the reader, the writer and StringToBytes/BytesToString, so text written and
        ''' read back must use the same encoding choice.
        ''' </summary>
        Private enc As Encoding
        Private fs As Stream = Nothing

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Create instance of Binary File
        ''' </summary>
        ''' <param name="ASCII">Use ASCII instead of UTF-8 encoding</param>
        Public Sub New(ByVal ConnectionName As Stream, ByVal ASCII As Boolean)
            ' The encoding is chosen before the reader and writer are built because both take it
            ' at construction.
            fs = ConnectionName
            If ASCII Then
                enc = Encoding.ASCII
            Else
                enc = Encoding.UTF8
            End If
            If ConnectionName.CanWrite Then bw = New BinaryWriter(fs, enc)
            If ConnectionName.CanRead Then br = New BinaryReader(fs, enc)
        End Sub

        ''' <summary>
        ''' Create instance of Binary File
        ''' </summary>
        ''' <param name="CodePage">Codepage encoding</param>
        Public Sub New(ByVal ConnectionName As Stream, ByVal CodePage As Integer)
            ' GetEncoding throws for a code page the platform does not support, before the stream
            ' is stored.
            enc = System.Text.Encoding.GetEncoding(CodePage)
            fs = ConnectionName
            If ConnectionName.CanWrite Then bw = New BinaryWriter(fs, enc)
            If ConnectionName.CanRead Then br = New BinaryReader(fs, enc)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Return DLL Version Info
        ''' </summary>
        Public ReadOnly Property DLLVersion() As Double
            Get
                Return 1.2
            End Get
        End Property

#End Region


#Region "EmbedFile/RetrieveFile"
        ''' <summary>
        ''' Write File to BinaryFile
        ''' </summary>
        Public Sub EmbedFile(ByVal FileName As String)
            Using fileStr As New FileStream(FileName, FileMode.Open, FileAccess.Read)
                Dim buffer As Byte() = New Byte(4095) {}
                ' The Int64 byte count goes first so RetrieveFile and RetrieveImage know how many
                ' bytes to take; e.g. a 10000-byte file becomes 8 prefix bytes plus 10000 data
                ' bytes.
                bw.Write(fileStr.Length)
                Dim bytesRead As Integer = fileStr.Read(buffer, 0, 4096)
                Do While bytesRead > 0
                    ' Data goes straight to the underlying stream in chunks of up to 4096 bytes,
                    ' right after the prefix written through the writer.
                    fs.Write(buffer, 0, bytesRead)
                    bytesRead = fileStr.Read(buffer, 0, 4096)
                Loop
            End Using
        End Sub

        ''' <summary>
        ''' Read File from BinaryFile
        ''' </summary>
        Public Sub RetrieveFile(ByVal TargetFile As String)
            Using fileStr As New FileStream(TargetFile, FileMode.Create, FileAccess.Write)
                Dim buffer(4095) As Byte
                ' Reads the 8-byte prefix written by EmbedFile, so the stream must be positioned
                ' exactly on it.
                Dim length As Long = br.ReadInt64
                ' Each read asks for at most the bytes still owed, so the copy never consumes what
                ' follows the file. For a length of 10000 the requests are 4096, 4096 and 1808; a
                ' length of 0 skips the loop and leaves an empty target file.
                Dim BytesRead As Integer = fs.Read(buffer, 0, Math.Min(4096, CInt(length)))
                Dim nTotalWrite As Long = 0
                While nTotalWrite < length
                    ' A stream that ends before the stored length is reached can never fill it.
                    If BytesRead = 0 Then Throw New EndOfStreamException()
                    nTotalWrite += BytesRead
                    fileStr.Write(buffer, 0, BytesRead)
                    BytesRead = fs.Read(buffer, 0, Math.Min(4096, CInt(length - nTotalWrite)))
                End While
            End Using
        End Sub
#End Region

#Region "RetrieveImage"


        ''' <summary>
        ''' Read Image from BinaryFile
        ''' </summary>
        Public Function RetrieveImage() As Bitmap
            ' Expects the same length-prefixed layout that EmbedFile writes and RetrieveFile
            ' reads.
            Dim length As Long = br.ReadInt64
            ' The length prefix sets the initial capacity, so the image bytes are copied without
            ' regrowing the buffer. The bitmap reads from this stream for as long as it lives, so
            ' the stream is not disposed here.
            Dim ImageStream As New System.IO.MemoryStream(CInt(length))
            Dim buffer(4095) As Byte
            Dim BytesRead As Integer = fs.Read(buffer, 0, Math.Min(4096, CInt(length)))
            Dim nTotalWrite As Long = 0

            While nTotalWrite < length
                If BytesRead = 0 Then Throw New EndOfStreamException()
                nTotalWrite += BytesRead
                ImageStream.Write(buffer, 0, BytesRead)
                BytesRead = fs.Read(buffer, 0, Math.Min(4096, CInt(length - nTotalWrite)))

            End While

            ' The bitmap is decoded from the start of the copied bytes.
            ImageStream.Position = 0
            Return New Bitmap(ImageStream)
        End Function

#End Region

#Region "Offset"

        ''' <summary>
        ''' Move Offset inside File
        ''' </summary>
        Public Sub Offset(ByVal i As Long)
            ' Moves relative to the current position, so a negative value moves back; the stream
            ' must support seeking.
            fs.Seek(i, SeekOrigin.Current)
        End Sub

#End Region


        Public Sub WriteInt16(ByVal i As Short)
            bw.Write(i)
        End Sub

        Public Sub WriteInt32(ByVal i As Int32)
            bw.Write(i)
        End Sub

        Public Sub WriteInt64(ByVal i As Long)
            bw.Write(i)
        End Sub

        Public Sub WriteSingle(ByVal i As Single)
            bw.Write(i)
        End Sub

        Public Sub WriteString(ByVal s As String)
            ' BinaryWriter puts the length of the encoded bytes before them, and ReadString relies
            ' on it; WriteBytes with StringToBytes gives text without that prefix.
            bw.Write(s)
        End Sub


        Public Sub WriteBytes(ByVal buffer As Byte())
            ' Writes raw bytes with no length prefix, so the reader has to know the count some
            ' other way.
            fs.Write(buffer, 0, buffer.GetLength(0))
        End Sub

        Public Sub WriteBytes(ByVal buffer As Byte(), ByVal index As Integer, ByVal count As Integer)
            fs.Write(buffer, index, count)
        End Sub


        Public Sub WriteDouble(ByVal d As Double)
            bw.Write(d)
        End Sub

        Public Sub WriteBool(ByVal b As Boolean)
            bw.Write(b)
        End Sub

        Public Sub WriteByte(ByVal b As Byte)
            bw.Write(b)
        End Sub

        Public Function ReadByte() As Byte
            Return br.ReadByte
        End Function

        Public Function ReadDouble() As Double
            Return br.ReadDouble
        End Function

        Public Function ReadSingle() As Single
            Return br.ReadSingle
        End Function

        Public Function ReadBool() As Boolean
            Return br.ReadBoolean
        End Function

        ''' <summary>
        ''' The stored value is two bytes; it is only widened to Int32 on return.
        ''' </summary>
        Public Function ReadInt16() As Int32
            Return br.ReadInt16
        End Function

        Public Function ReadInt32() As Int32
            Return br.ReadInt32
        End Function

        Public Function ReadInt64() As Long
            Return br.ReadInt64
        End Function

        Public Function ReadString() As String
            Return br.ReadString
        End Function

        Public Function ReadBytes(ByVal buffer As Byte(), ByVal count As Integer) As Integer
            ' Fills from index 0 and returns the count actually read, which can be less than count
            ' near the end of the stream and is 0 at its end.
            Return fs.Read(buffer, 0, count)
        End Function

        ''' <summary>
        ''' Absolute position shared by every read and write here; setting it needs a seekable
        ''' stream.
        ''' </summary>
        Public Property Position() As Long
            Get
                Return fs.Position
            End Get
            Set(ByVal Value As Long)
                fs.Position = Value
            End Set
        End Property

        Public ReadOnly Property Length() As Long
            Get
                Return fs.Length
            End Get
        End Property

        Public Function StringToBytes(ByVal [String] As String) As Byte()
            Return enc.GetBytes([String])
        End Function

        Public Function BytesToString(ByVal Buffer As Byte(), ByVal Index As Integer, ByVal Count As Integer) As String
            Return enc.GetString(Buffer, Index, Count)
        End Function

        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' Each of the three is closed only if it was created.
            If br IsNot Nothing Then br.Close()
            If bw IsNot Nothing Then bw.Close()
            If fs IsNot Nothing Then fs.Close()
        End Sub

    End Class
End Namespace
