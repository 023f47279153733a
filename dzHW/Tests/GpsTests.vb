''' <summary>
''' Feeds NMEA text to the GPS decoder and checks that a GPRMC sentence followed by GPGGA raises
''' GPSDecoded once, with raw fields kept as text and the position turned into signed decimal
''' degrees. The decoder keeps unused text in GPSBuffer between calls, so input may arrive in any
''' size of piece. The second test covers southern and western signs, an empty position, dropping
''' the buffer past 1000 characters, and recovery after a sentence cut short.
''' </summary>
Public Class GpsTests
    Private Const Rmc As String = "$GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,230394,003.1,W*6A" & vbCrLf
    Private Const Gga As String = "$GPGGA,123519,4807.038,N,01131.000,E,1,08,0.9,545.4,M,46.9,M,,*47" & vbCrLf

    <Fact>
    Public Sub PairFedInPiecesRaisesDecodedOnce()
        Dim g As New DecodeGPS.GPS()
        Dim count As Integer = 0
        Dim sender As Object = Nothing
        AddHandler g.GPSDecoded, Sub(s, e)
                                     count += 1
                                     sender = s
                                 End Sub
        Dim all As String = Rmc & Gga
        ' Seven-character slices split sentences in the middle of fields, which shows that the
        ' buffer joins pieces across calls.
        For i As Integer = 0 To all.Length - 1 Step 7
            g.GPSStream(all.Substring(i, Math.Min(7, all.Length - i)))
        Next
        Assert.Equal(1, count)
        ' The event's sender is an array holding the decoder and the event name.
        Assert.Same(g, DirectCast(sender, Object())(0))
        Assert.Equal("GPSDecoded", DirectCast(sender, Object())(1))
        Assert.Equal("123519", g.UTCTime)
        Assert.Equal("230394", g.UTCDate)
        Assert.Equal("A", g.Status)
        Assert.Equal("4807.038", g.Latitude)
        Assert.Equal("N", g.LatitudeHemisphere)
        Assert.Equal("01131.000", g.Longitude)
        Assert.Equal("022.4", g.SpeedOverGround)
        Assert.Equal("084.4", g.CourseOverGround)
        Assert.Equal("08", g.NumberOfSatellites)
        Assert.Equal("545.4", g.Altitude)
        ' 4807.038 is 48 degrees and 7.038 minutes, and 48 + 7.038/60 = 48.1173.
        Assert.Equal(48.1173, g.DecimalLatitude, 4)
        ' 01131.000 is 11 degrees and 31 minutes, and 11 + 31/60 ≈ 11.516667.
        Assert.Equal(11.516667, g.DecimalLongitude, 5)
        Assert.Equal("", g.GPSBuffer)
    End Sub

    <Fact>
    Public Sub SouthWestBadFieldsAndOverflow()
        Dim g As New DecodeGPS.GPS()
        ' S and W make the decimal values negative.
        g.GPSStream(Rmc.Replace(",N,", ",S,").Replace(",E,", ",W,") & Gga)
        Assert.Equal(-48.1173, g.DecimalLatitude, 4)
        Assert.Equal(-11.516667, g.DecimalLongitude, 5)
        ' An empty position zeroes the decimals but keeps the raw text.
        g.GPSStream("$GPRMC,1,V,,,,,,,010100,," & vbCrLf & Gga)
        Assert.Equal(0.0, g.DecimalLatitude)
        Assert.Equal("", g.Latitude)
        ' GPRMC alone never decodes; past 1000 characters the buffer is dropped.
        Dim raised As Boolean = False
        AddHandler g.GPSDecoded, Sub(s, e) raised = True
        g.GPSStream(Rmc)
        Assert.Equal(Rmc, g.GPSBuffer)
        g.GPSStream(New String("x"c, 1000))
        Assert.Equal("", g.GPSBuffer)
        ' After the drop, this GGA has no RMC before it, so no event is raised.
        g.GPSStream(Gga)
        Assert.False(raised)
        ' A sentence cut short fails once; the pair after it decodes.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() g.GPSStream("$GPRMC,1,A" & vbCrLf))
        ' A full pair after the failed sentence decodes normally and leaves the buffer empty.
        g.GPSStream(Rmc & Gga)
        Assert.True(raised)
        Assert.Equal("123519", g.UTCTime)
        Assert.Equal("", g.GPSBuffer)
    End Sub
End Class
