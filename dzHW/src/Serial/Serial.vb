' Wraps a System.IO.Ports.SerialPort in members that use port numbers, letter parity codes and
' numeric stop bits. Both constructors create the port and then call SharedNew, which raises RTS
' and DTR, sets ASCII encoding and 100 ms timeouts, and hooks DataReceived. Incoming data raises
' OnCom only while EnableOnComm is True. On Mono, opening the port through PortOpen also starts a
' polling thread that raises it. Dispose closes the port and drops every OnCom handler.
Imports System.IO.Ports
Imports System.Text

Namespace Serial
Public Class Serial
    Implements IDisposable

    ''' <summary>
    ''' The single port that every member reads or changes; both constructors assign it before
    ''' anything else runs.
    ''' </summary>
    Private sp As System.IO.Ports.SerialPort

    Public ReadOnly Property DLLVersion() As Double
        Get
            Return 1.1
        End Get
    End Property

#Region "New Routines"

    ''' <summary>
    ''' Starts from SerialPort's default settings before SharedNew changes the modem lines, the
    ''' encoding and the timeouts.
    ''' </summary>
    Public Sub New()
        sp = New System.IO.Ports.SerialPort
        SharedNew()
    End Sub
    ''' <summary>
    ''' Port 3 becomes "COM3". Parity is decided by its first letter, case ignored, so "even" and
    ''' "E" both select Even and any other letter selects None; an empty string raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Sub New(ByVal Port As Integer, ByVal BitRate As Integer, ByVal Parity As String, ByVal DataBits As Integer, ByVal stopBits As Single)
        Dim PortName As String = "COM" & Port.ToString
        Dim P As IO.Ports.Parity
        Select Case Parity.ToUpper()(0)
            Case "E"c
                P = IO.Ports.Parity.Even
            Case "M"c
                P = IO.Ports.Parity.Mark
            Case "O"c
                P = IO.Ports.Parity.Odd
            Case "S"c
                P = IO.Ports.Parity.Space
            Case Else
                P = IO.Ports.Parity.None
        End Select
        Dim SB As IO.Ports.StopBits = IO.Ports.StopBits.One
        ' Only exactly 1.5, 2 or 0 changes the default of One; 1 and any other number keep One.
        If stopBits = 1.5 Then
            SB = IO.Ports.StopBits.OnePointFive
        ElseIf stopBits = 2 Then
            SB = IO.Ports.StopBits.Two
        ElseIf stopBits = 0 Then
            SB = IO.Ports.StopBits.None
        End If
        ' The port is only configured here, not opened; PortOpen opens it.
        sp = New SerialPort(PortName, BitRate, P, DataBits, SB)
        SharedNew()
    End Sub

#End Region

    Private Sub SharedNew()
        sp.RtsEnable = True
        sp.DtrEnable = True
        sp.Encoding = Encoding.ASCII
        sp.ReadTimeout = 100
        sp.WriteTimeout = 100
        ' OnCom handlers receive this two-element array as their sender, not the Serial object
        ' itself.
        eventObject = New Object() {Me, "OnCom"}
        ' Hooked once per instance; the handler checks m_enableOnComm on every call, so switching
        ' EnableOnComm needs no rehooking.
        AddHandler sp.DataReceived, AddressOf sp_DataReceived
    End Sub

    Public Event OnCom As EventHandler
    Private eventObject As Object()
    ''' <summary>
    ''' False by default, so OnCom does not fire until EnableOnComm is set.
    ''' </summary>
    Private m_enableOnComm As Boolean

    Public Property EnableOnComm() As Boolean
        Get
            Return m_enableOnComm
        End Get
        Set(ByVal Value As Boolean)
            m_enableOnComm = Value
        End Set
    End Property

    ''' <summary>
    ''' SerialPort raises DataReceived on a secondary thread, so OnCom handlers run there and not on
    ''' the thread that opened the port; their event argument is always Nothing.
    ''' </summary>
    Private Sub sp_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
        If Not m_enableOnComm Then Exit Sub
        RaiseEvent OnCom(eventObject, Nothing)


    End Sub


    Public Function InputString() As String
        ' ReadExisting decodes with the ASCII encoding set in SharedNew and returns an empty
        ' string when nothing is waiting.
        Return sp.ReadExisting
    End Function

    Public ReadOnly Property InBufferCount() As Integer
        Get
            Return sp.BytesToRead
        End Get
    End Property

    Public Sub Output(ByVal Value As String)
        sp.Write(Value)
    End Sub

    Public Sub Output(ByVal Value() As Byte)
        sp.Write(Value, 0, Value.Length)
    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty array, when no bytes are waiting; otherwise it reads as many
    ''' bytes as were counted at that moment.
    ''' </summary>
    Public Function InputArray() As Byte()
        Dim Buffer() As Byte = Nothing
        If sp.BytesToRead > 0 Then
            ReDim Buffer(sp.BytesToRead - 1)
            sp.Read(Buffer, 0, Buffer.Length)
        End If
        Return Buffer
    End Function

#Region "Properties"

    Public Property CommPort() As Integer
        Get
            ' Strips the first three characters, so "COM12" gives 12; a port name not shaped like
            ' COM and a number makes Parse throw.
            Return Integer.Parse(sp.PortName.Remove(0, 3))
        End Get
        Set(ByVal value As Integer)
            sp.PortName = "COM" & value.ToString
        End Set
    End Property

    Public Property BitRate() As Integer
        Get
            Return sp.BaudRate
        End Get
        Set(ByVal value As Integer)
            sp.BaudRate = value
        End Set
    End Property

    ''' <summary>
    ''' Shares sp.Handshake with XonXoffHandshaking: turning either on replaces the other, and
    ''' turning either off sets None, which clears both. RequestToSendXOnXOff reads as False from
    ''' both.
    ''' </summary>
    Public Property CTSHandshaking() As Boolean
        Get
            Return sp.Handshake = IO.Ports.Handshake.RequestToSend
        End Get
        Set(ByVal value As Boolean)
            If value Then
                sp.Handshake = IO.Ports.Handshake.RequestToSend
            Else
                sp.Handshake = IO.Ports.Handshake.None
            End If
        End Set
    End Property

    Public Property DataBits() As Integer
        Get
            Return sp.DataBits
        End Get
        Set(ByVal value As Integer)
            sp.DataBits = value
        End Set
    End Property

    Public Property MaxOutputLen() As Integer
        Get
            Return sp.WriteBufferSize
        End Get
        Set(ByVal value As Integer)
            sp.WriteBufferSize = value
        End Set
    End Property

    Public Property MaxInputLen() As Integer
        Get
            Return sp.ReadBufferSize
        End Get
        Set(ByVal value As Integer)
            sp.ReadBufferSize = value
        End Set
    End Property

    ''' <summary>
    ''' Each parity is reported by the same letter that the setter and the constructor accept, so a
    ''' value read here can be written back unchanged.
    ''' </summary>
    Public Property Parity() As String
        Get
            Select Case sp.Parity
                Case IO.Ports.Parity.Even
                    Return "E"
                Case IO.Ports.Parity.Mark
                    Return "M"
                Case IO.Ports.Parity.Odd
                    Return "O"
                Case IO.Ports.Parity.Space
                    Return "S"
                Case Else
                    Return "N"
            End Select
        End Get
        Set(ByVal value As String)
            ' Same first-letter rule as the constructor; any other letter gives None.
            Select Case value.ToUpper()(0)
                Case "E"c
                    sp.Parity = IO.Ports.Parity.Even
                Case "M"c
                    sp.Parity = IO.Ports.Parity.Mark
                Case "O"c
                    sp.Parity = IO.Ports.Parity.Odd
                Case "S"c
                    sp.Parity = IO.Ports.Parity.Space
                Case Else
                    sp.Parity = IO.Ports.Parity.None
            End Select
        End Set
    End Property

    Public Property StopBits() As Single
        Get
            ' Every setting other than None, One and OnePointFive reports 2.
            If sp.StopBits = IO.Ports.StopBits.None Then
                Return 0
            ElseIf sp.StopBits = IO.Ports.StopBits.One Then
                Return 1
            ElseIf sp.StopBits = IO.Ports.StopBits.OnePointFive Then
                Return 1.5
            Else
                Return 2
            End If
        End Get
        Set(ByVal value As Single)
            ' Same rule as the constructor: any value other than 1.5, 2 or 0 sets One.
            If value = 1.5 Then
                sp.StopBits = IO.Ports.StopBits.OnePointFive
            ElseIf value = 2 Then
                sp.StopBits = IO.Ports.StopBits.Two
            ElseIf value = 0 Then
                sp.StopBits = IO.Ports.StopBits.None
            Else
                sp.StopBits = IO.Ports.StopBits.One
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both timeouts start at 100 ms and change only together, so the write timeout stands for
    ''' both.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return sp.WriteTimeout
        End Get
        Set(ByVal value As Integer)
            sp.WriteTimeout = value
            sp.ReadTimeout = value
        End Set
    End Property

    Public Property XonXoffHandshaking() As Boolean
        Get
            Return sp.Handshake = IO.Ports.Handshake.XOnXOff
        End Get
        Set(ByVal value As Boolean)
            If value Then
                sp.Handshake = IO.Ports.Handshake.XOnXOff
            Else
                sp.Handshake = IO.Ports.Handshake.None
            End If
        End Set
    End Property

#End Region

    Public Property PortOpen() As Boolean
        Get
            Return sp.IsOpen
        End Get
        Set(ByVal value As Boolean)
            If value Then
                sp.Open()
                ' Mono never raises DataReceived: there a watcher raises it while bytes wait to be read.
                If Type.GetType("Mono.Runtime") IsNot Nothing Then
                    ' Each opening starts its own background watcher, which does not keep the
                    ' process alive and ends on its own once the port is closed.
                    Dim watcher As New System.Threading.Thread(AddressOf WatchInput)
                    watcher.IsBackground = True
                    watcher.Start()
                End If
            Else
                sp.Close()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checks every 20 ms and calls sp_DataReceived on each pass while unread bytes remain, so an
    ''' enabled OnCom repeats about every 20 ms until the data is read.
    ''' </summary>
    Private Sub WatchInput()
        Try
            While sp.IsOpen
                If sp.BytesToRead > 0 Then sp_DataReceived(sp, Nothing)
                System.Threading.Thread.Sleep(20)
            End While
        Catch ex As Exception
            ' The port was closed between two looks.
        End Try
    End Sub

    Public Property RTSEnable() As Boolean
        Get
            Return sp.RtsEnable
        End Get
        Set(ByVal value As Boolean)
            sp.RtsEnable = value
        End Set
    End Property

    Public Property DTREnable() As Boolean
        Get
            Return sp.DtrEnable
        End Get
        Set(ByVal value As Boolean)
            sp.DtrEnable = value
        End Set
    End Property

    ''' <summary>
    ''' CTS, DSR and CD report the current state of the incoming modem lines.
    ''' </summary>
    Public ReadOnly Property CTS() As Boolean
        Get
            Return sp.CtsHolding
        End Get
    End Property

    Public ReadOnly Property DSR() As Boolean
        Get
            Return sp.DsrHolding
        End Get
    End Property

    Public ReadOnly Property CD() As Boolean
        Get
            Return sp.CDHolding
        End Get
    End Property

    ''' <summary>
    ''' Closes the port only if it is open, so a second call does no further work.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        If Not sp Is Nothing Then
            If sp.IsOpen Then sp.Close()
        End If

        ' OnComEvent is the hidden delegate field Visual Basic creates for the OnCom event;
        ' clearing it removes every handler at once.
        OnComEvent = Nothing

    End Sub
End Class
End Namespace
