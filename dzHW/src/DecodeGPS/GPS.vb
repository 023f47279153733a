' Collects chunks of GPS receiver text and decodes one RMC and one GGA sentence into string fields
' and signed decimal degrees. Callers pass each chunk to GPSStream. Once both markers are in the
' buffer and each is followed by a CRLF, the buffer is cleared and fields are read by comma
' position. After that GPSDecoded is raised. The properties keep the last decoded values, and they
' stay Nothing until the first decode.
Option Explicit On

Imports System.Globalization

Namespace DecodeGPS
Public Class GPS

  Public Event GPSDecoded As System.EventHandler
  Private m_Latitude As String
  Private m_Longitude As String
  Private m_LatitudeHemisphere As String
  Private m_LongitudeHemisphere As String
  Private m_CourseOverGround As String
  Private m_SpeedOverGround As String
  Private m_Status As String
  Private m_DecimalLat As Double
  Private m_DecimalLon As Double
  Private m_Altitude As String
  Private m_NumberOfSatellites As String
  Private m_UTCDate As String
  Private m_UTCTime As String
  Public GPSBuffer As String = ""
  ''' <summary>
  ''' The fixed en-US culture parses "." as the decimal point whatever the device culture is.
  ''' </summary>
  Private cul As New CultureInfo("en-US", False)
  ''' <summary>
  ''' The event's sender is this two-element array, not the instance itself.
  ''' </summary>
  Private eventObject() As Object = {Me, "GPSDecoded"}

  ''' <summary>
  ''' Every character of Separators acts as a separator on its own.
  ''' </summary>
  Public Function StrSplit(ByVal RawString As String,
                    ByVal Separators As String) As String()
    Return RawString.Split(Separators.ToCharArray)
  End Function

  Public ReadOnly Property DLLVersion() As Double
    Get
      Return 1.1
    End Get
  End Property

  Public ReadOnly Property NumberOfSatellites() As String
    Get
      Return m_NumberOfSatellites
    End Get
  End Property
  Public ReadOnly Property Altitude() As String
    Get
      Return m_Altitude
    End Get
  End Property

  Public ReadOnly Property DecimalLatitude() As Double
    Get
      Return m_DecimalLat
    End Get
  End Property

  Public ReadOnly Property DecimalLongitude() As Double
    Get
      Return m_DecimalLon
    End Get
  End Property

  Public ReadOnly Property Status() As String
    Get
      Return m_Status
    End Get
  End Property

  Public ReadOnly Property Latitude() As String
    Get
      Return m_Latitude
    End Get
  End Property

  Public ReadOnly Property Longitude() As String
    Get
      Return m_Longitude
    End Get
  End Property

  Public ReadOnly Property LatitudeHemisphere() As String
    Get
      Return m_LatitudeHemisphere
    End Get
  End Property

  Public ReadOnly Property LongitudeHemisphere() As String
    Get
      Return m_LongitudeHemisphere
    End Get
  End Property

  Public ReadOnly Property CourseOverGround() As String
    Get
      Return m_CourseOverGround
    End Get
  End Property

  Public ReadOnly Property SpeedOverGround() As String
    Get
      Return m_SpeedOverGround
    End Get
  End Property

  Public ReadOnly Property UTCTime() As String
    Get
      Return m_UTCTime
    End Get
  End Property

  Public ReadOnly Property UTCDate() As String
    Get
      Return m_UTCDate
    End Get
  End Property

  Public Sub GPSStream(ByVal GPSData As String)

    Dim sep() As Char = ",".ToCharArray()
    GPSBuffer = GPSBuffer & GPSData
    ' Do we have a GPRMC string?
    ' Do we have a GPGGA string?
    Dim Ipos As Integer = GPSBuffer.IndexOf("GPRMC")
    Dim Jpos As Integer = GPSBuffer.IndexOf("GPGGA")
    ' IndexOf finds the first occurrence of each marker. The CRLF must come after the marker, so a
    ' sentence that is still arriving is left in the buffer.
    If Ipos > -1 AndAlso GPSBuffer.IndexOf(vbCrLf, Ipos) > -1 AndAlso
       (Jpos > -1 AndAlso GPSBuffer.IndexOf(vbCrLf, Jpos) > -1) Then
      ' Each substring runs from its marker to the end of the buffer. After splitting, the marker
      ' is field 0 and later text can spill into the last field read.
      Dim GPRMC As String = GPSBuffer.Substring(Ipos)
      Dim GPGGA As String = GPSBuffer.Substring(Jpos)
      ' The pair is taken out of the buffer before it is decoded, so a sentence with too few
      ' fields fails only this once.
      GPSBuffer = ""
      ' Split GPS Data by comma
      Dim GPSFields() As String = GPRMC.Split(sep)
      m_UTCTime = GPSFields(1)
      m_Status = GPSFields(2)
      m_Latitude = GPSFields(3)
      m_LatitudeHemisphere = GPSFields(4)
      m_Longitude = GPSFields(5)
      m_LongitudeHemisphere = GPSFields(6)
      m_SpeedOverGround = GPSFields(7)
      m_CourseOverGround = GPSFields(8)
      m_UTCDate = GPSFields(9)
      Try
        ' Example: "4807.038" / 100 = 48.07038. Int gives 48, and 0.07038 * 100 / 60 = 0.1173, so
        ' the result is 48.1173.
        Dim Templat As Double = Double.Parse(m_Latitude, cul) / 100
        Dim Templon As Double = Double.Parse(m_Longitude, cul) / 100
        ' convert Deg-min to decimal

        Dim Temp1 As Double = Int(Templat)
        m_DecimalLat = (Templat - Temp1) * 100 / 60 + Temp1
        ' convert Deg-min to decimal
        Temp1 = Int(Templon)
        m_DecimalLon = (Templon - Temp1) * 100 / 60 + Temp1
        If m_LatitudeHemisphere = "S" Then _
           m_DecimalLat = m_DecimalLat * -1
        If m_LongitudeHemisphere = "W" Then _
           m_DecimalLon = m_DecimalLon * -1
      Catch ex As Exception
        m_DecimalLat = 0.0
        m_DecimalLon = 0.0
      End Try
      ' Do the GGA String
      Dim GPSGGA() As String = GPGGA.Split(sep)
      ' A GGA sentence with fewer than ten fields throws here, so GPSDecoded is not raised.
      m_NumberOfSatellites = GPSGGA(7)
      m_Altitude = GPSGGA(9)
      RaiseEvent GPSDecoded(eventObject, Nothing)
    ElseIf GPSBuffer.Length > 1000 Then
      ' When no complete pair has arrived within 1000 characters, all buffered text is dropped.
      GPSBuffer = ""
    End If
  End Sub

End Class
End Namespace
