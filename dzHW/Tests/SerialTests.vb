Imports System.Diagnostics
Imports System.Threading

''' <summary>Serial on the serial device stand-in: a null-modem pty pair the test makes with socat in
''' a folder of its own (the program's end COM9 there, the device's end gps9), with the modem-line
''' stand-in preloaded as test.sh runs the tests.</summary>
Public Class SerialTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance has its own folder, so the pty links of parallel runs never clash.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' The constructor switches into the folder and Dispose switches back, so the starting
    ''' directory is saved here.
    ''' </summary>
    Private ReadOnly before As String = Environment.CurrentDirectory
    Private ReadOnly pair As Process

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' Two linked ptys: what is written at one end is read at the other, and the links are
        ' named COM9 and gps9 inside the folder.
        pair = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=COM9 pty,raw,echo=0,link=gps9") With {.UseShellExecute = False, .WorkingDirectory = dir})
        ' The links appear some time after the process starts, so the constructor waits for gps9
        ' before going on.
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(dir, "gps9"))))
        ' Switching into the folder lets port 9 find its COM9 link here.
        Environment.CurrentDirectory = dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = before
        ' Stopping the pair process removes the ptys, and the wait lets the folder be deleted
        ' afterwards.
        pair.Kill()
        pair.WaitForExit(5000)
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Checks every 20 ms for up to 5 seconds and returns False on timeout, so the calling
    ''' assertion reports the failure.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim until As Date = Now.AddSeconds(5)
        While Now < until
            If condition() Then Return True
            Thread.Sleep(20)
        End While
        Return False
    End Function

    ' The device's end, one stream a direction (Mono's FileStream writes back what it read ahead
    ' when a stream that reads is then written to).
    Private Function DeviceEnd(ByVal access As FileAccess) As FileStream
        Return New FileStream(Path.Combine(dir, "gps9"), FileMode.Open, access, FileShare.ReadWrite)
    End Function

    <Fact>
    Public Sub OutputInputAndOnComThroughThePair()
        ' Port 9, 4800 baud, no parity, 8 data bits, 1 stop bit.
        Dim ser As New Serial.Serial(9, 4800, "N", 8, 1)
        Dim events As Integer = 0
        Dim sender As Object = Nothing
        AddHandler ser.OnCom, Sub(s, e)
                                  sender = s
                                  Interlocked.Increment(events)
                              End Sub
        Assert.False(ser.PortOpen)
        ser.PortOpen = True
        Assert.True(ser.PortOpen)
        Using device As FileStream = DeviceEnd(FileAccess.Read), toPort As FileStream = DeviceEnd(FileAccess.Write)
            ' Text and byte output go out in order and arrive as one run, "hi AB".
            ser.Output("hi ")
            ser.Output(New Byte() {65, 66})
            Dim got(4) As Byte
            Dim n As Integer = 0
            ' Reads loop because a pty read can return fewer bytes than were asked for.
            While n < 5
                n += device.Read(got, n, 5 - n)
            End While
            Assert.Equal("hi AB", Encoding.ASCII.GetString(got))

            ' Without EnableOnComm the data waits unannounced.
            toPort.Write(Encoding.ASCII.GetBytes("one"), 0, 3) : toPort.Flush()
            Assert.True(WaitFor(Function() ser.InBufferCount = 3))
            ' The extra 200 ms gives a late event time to show up before the count is checked.
            Thread.Sleep(200)
            Assert.Equal(0, events)
            ' InputString takes all the buffered bytes, so InputArray then returns Nothing.
            Assert.Equal("one", ser.InputString())
            Assert.Null(ser.InputArray())

            ser.EnableOnComm = True
            toPort.Write(New Byte() {1, 2, 3}, 0, 3) : toPort.Flush()
            Assert.True(WaitFor(Function() events > 0))
            ' The OnCom sender is an array holding the port and the event name.
            Assert.Same(ser, DirectCast(sender, Object())(0))
            Assert.Equal("OnCom", DirectCast(sender, Object())(1))
            ' The event can fire before all three bytes have arrived, so the test waits for the
            ' count.
            Assert.True(WaitFor(Function() ser.InBufferCount = 3))
            Assert.Equal(New Byte() {1, 2, 3}, ser.InputArray())
        End Using
        ser.PortOpen = False
        Assert.False(ser.PortOpen)
        ser.Dispose()
    End Sub

    <Fact>
    Public Sub SettingsReadBackAndModemLines()
        Dim ser As New Serial.Serial(9, 9600, "e", 7, 1.5F)
        ' The parity letter reads back in upper case, and stop bits of 1.5 are kept.
        Assert.Equal("E", ser.Parity)
        Assert.Equal(1.5F, ser.StopBits)
        Assert.Equal(9, ser.CommPort)
        For Each letter As String In New String() {"M", "O", "S", "N"}
            ser.Parity = letter.ToLower()
            Assert.Equal(letter, ser.Parity)
        Next
        ser.Parity = "x"
        ' An unknown letter falls back to N, both through the property and through the
        ' constructor.
        Assert.Equal("N", ser.Parity)
        Assert.Equal("N", New Serial.Serial(9, 9600, "?", 8, 1).Parity)
        ser.StopBits = 2
        Assert.Equal(2.0F, ser.StopBits)
        ser.StopBits = 1.2F
        ' 1.2 is not an accepted count and reads back as 1.
        Assert.Equal(1.0F, ser.StopBits)
        ' No stop bits is refused by the port, as on every .NET.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() ser.StopBits = 0)
        ' An empty parity string throws IndexOutOfRangeException.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() ser.Parity = "")
        ser.CTSHandshaking = True
        Assert.True(ser.CTSHandshaking)
        ser.XonXoffHandshaking = True
        ' Turning on XonXoff handshaking turns CTS handshaking off, so only one kind is on at a
        ' time.
        Assert.False(ser.CTSHandshaking)
        ser.XonXoffHandshaking = False
        Assert.False(ser.XonXoffHandshaking)
        ' CommPort can change while the port is closed.
        ser.CommPort = 12
        Assert.Equal(12, ser.CommPort)

        ser.CommPort = 9
        ser.PortOpen = True
        ' RTS and DTR are both on right after opening.
        Assert.True(ser.RTSEnable And ser.DTREnable)
        ser.RTSEnable = False
        ser.DTREnable = False
        Assert.False(ser.RTSEnable Or ser.DTREnable)
        ' CTS, DSR and CD all read True on this pair.
        Assert.True(ser.CTS And ser.DSR And ser.CD)
        ser.Dispose()
        ' Dispose closes the port.
        Assert.False(ser.PortOpen)
        Dim missing As New Serial.Serial(8, 4800, "N", 8, 1)
        ' Port 8 has no link in the folder, so opening it throws IOException.
        Assert.Throws(Of IOException)(Sub() missing.PortOpen = True)
    End Sub

    <Fact>
    Public Sub GpsStandInDecodedThroughSerial()
        Dim ser As New Serial.Serial(9, 4800, "N", 8, 1)
        Dim decoder As New DecodeGPS.GPS()
        Dim fixes As New List(Of String)
        AddHandler decoder.GPSDecoded, Sub(s, e)
                                           Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                                           ' The handler runs on the port's event thread while the
                                           ' test thread reads the list, so both sides lock it.
                                           SyncLock fixes
                                               fixes.Add(decoder.UTCTime & " " & decoder.UTCDate & " " & decoder.DecimalLatitude.ToString("0.0000", inv) & " " & decoder.DecimalLongitude.ToString("0.0000", inv) & " " & decoder.NumberOfSatellites)
                                           End SyncLock
                                       End Sub
        ' Each OnCom drains the input into the decoder, whose buffer joins sentences split across
        ' events.
        AddHandler ser.OnCom, Sub(s, e) decoder.GPSStream(ser.InputString())
        ser.EnableOnComm = True
        ser.PortOpen = True
        ' Runs the gps program from the directory the tests started in; it writes to the device
        ' end using a position, a start time and a count of two.
        Dim gps As Process = Process.Start(New ProcessStartInfo(Path.Combine(before, "gps"), "gps9 -33.855 151.2258 2024-03-01T23:59:59 2") With {.UseShellExecute = False, .WorkingDirectory = dir})
        Assert.True(gps.WaitForExit(10000))
        Assert.True(WaitFor(Function() fixes.Count = 2))
        ' The second fix comes one second after the first and rolls both the time and the date
        ' over to the next day.
        Assert.Equal({"235959 010324 -33.8550 151.2258 08", "000000 020324 -33.8550 151.2258 08"}, fixes.ToArray())
        ser.Dispose()
    End Sub
End Class
