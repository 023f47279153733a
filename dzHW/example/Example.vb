' The device libraries' example: one command a job, each calling the library as a program of its
' kind would and printing what comes back. Run it with no arguments for the list of commands.
Module Example
    ''' <summary>
    ''' A single instance serves every command.
    ''' </summary>
    Private ReadOnly hw As New dzHW.dzHW()

    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("commands: gps N | windows | window TITLE text NEW|hide|show|front|move X Y W H|close |" &
                              " processes | kill NAME | device | reset | inputpanel on|off | time | settime H M S |" &
                              " setdate M D Y | regex PATTERN TEXT [REPLACEMENT] | listview FILE.csv")
            Return
        End If
        ' Each command reads its operands by position, so they must be given on the command line.
        Select Case args(0)
            Case "gps" : Gps(CInt(args(1)))
            Case "windows" : Windows()
            Case "window" : Window(args)
            Case "processes" : Console.WriteLine(String.Join(vbLf, hw.GetProcesses()))
            Case "kill" : Console.WriteLine("killed: " & hw.KillProcess(args(1)))
            Case "device"
                Console.WriteLine("AC line status: " & hw.GetACLineStatus())
                Console.WriteLine("battery percent: " & hw.GetBatteryLifePercent())
                Console.WriteLine("tick count: " & hw.GetTickCount())
                Console.WriteLine("module handle: " & hw.GetModuleHandle("NULL"))
                Console.WriteLine("beep: " & hw.MessageBeep(0))
            Case "reset" : Console.WriteLine("soft reset: " & hw.SoftReset())
            Case "inputpanel"
                ' Any value other than exactly "on" turns the panel off.
                hw.InputPanel = (args(1) = "on")
                Console.WriteLine("input panel: " & hw.InputPanel)
            Case "time", "settime", "setdate" : Clock(args)
            Case "regex" : RegexJob(args)
            Case "listview" : ListViewJob(args(1))
            Case Else : Console.WriteLine("unknown command " & args(0))
        End Select
    End Sub

    ' Opens COMn at 4800 8N1 and decodes what the GPS sends until the port's other end goes away.
    Private Sub Gps(ByVal port As Integer)
        ' 4800 baud, no parity, 8 data bits and one stop bit.
        Dim ser As New Serial.Serial(port, 4800, "N", 8, 1)
        Dim decoder As New DecodeGPS.GPS()
        ' Runs once for each decoded sentence pair and prints the decoder's latest values.
        AddHandler decoder.GPSDecoded, Sub(s, e)
                                           Console.WriteLine("time " & decoder.UTCTime & " date " & decoder.UTCDate & " status " & decoder.Status)
                                           ' Invariant culture keeps "." as the decimal point
                                           ' whatever the machine's locale.
                                           Console.WriteLine("latitude " & decoder.Latitude & " " & decoder.LatitudeHemisphere & " = " & decoder.DecimalLatitude.ToString("0.000000", Globalization.CultureInfo.InvariantCulture))
                                           Console.WriteLine("longitude " & decoder.Longitude & " " & decoder.LongitudeHemisphere & " = " & decoder.DecimalLongitude.ToString("0.000000", Globalization.CultureInfo.InvariantCulture))
                                           Console.WriteLine("speed " & decoder.SpeedOverGround & " course " & decoder.CourseOverGround & " satellites " & decoder.NumberOfSatellites & " altitude " & decoder.Altitude)
                                       End Sub
        ' OnCom fires on the port's secondary thread, so GPSStream and the printing handler both
        ' run there; InputString drains whatever text is buffered.
        AddHandler ser.OnCom, Sub(s, e) decoder.GPSStream(ser.InputString())
        ' Set before opening, because while it is False, notifications are dropped and not queued.
        ser.EnableOnComm = True
        ser.PortOpen = True
        ' The loop lasts as long as a file named COM plus the port number exists in the working
        ' directory.
        While IO.File.Exists("COM" & port)
            Threading.Thread.Sleep(100)
        End While
        Threading.Thread.Sleep(200)
        ' Dispose closes the port and detaches the OnCom handler.
        ser.Dispose()
    End Sub

    ' Every top-level window of the X server, topmost first.
    Private Sub Windows()
        Dim h As Integer = hw.GetWindowFirst(hw.GetWindowHandle("NULL", "NULL"))
        While h <> 0
            ' r holds left, top, right and bottom.
            Dim r() As Integer = hw.GetWindowRect(h)
            Console.WriteLine(h & " """ & hw.GetWindowText(h, 256) & """ class " & hw.GetClassName(h, 256) & " visible " & hw.IsWindowVisible(h) &
                              " at " & r(0) & "," & r(1) & " to " & r(2) & "," & r(3))
            h = hw.GetWindowNext(h)
        End While
    End Sub

    Private Sub Window(ByVal args() As String)
        Dim h As Integer = hw.GetWindowHandle("NULL", args(1))
        ' 0 means no window has that exact title.
        If h = 0 Then
            Console.WriteLine("no window titled " & args(1))
            Return
        End If
        ' An unknown action changes nothing, but the window's state is still printed.
        Select Case args(2)
            Case "text" : hw.SetWindowText(h, args(3))
            Case "hide" : hw.ShowWindow(h, 0)
            Case "show" : hw.ShowWindow(h, 5)
            ' front finds the window again by its title, not by h.
            Case "front" : hw.BringWindowToFront(args(1))
            ' The fourth and fifth numbers are width and height, so the right edge becomes X plus
            ' W.
            Case "move" : hw.SetWindowPos(h, 0, CInt(args(3)), CInt(args(4)), CInt(args(5)), CInt(args(6)), 4)
            Case "close" : Console.WriteLine("close posted: " & hw.PostMessageToWindow(args(1), &H10, 0, 0))
        End Select
        ' The state is read after the action, so it shows the result.
        Dim r() As Integer = hw.GetWindowRect(h)
        Console.WriteLine(h & " """ & hw.GetWindowText(h, 256) & """ visible " & hw.IsWindowVisible(h) & " at " & r(0) & "," & r(1) & " to " & r(2) & "," & r(3))
    End Sub

    Private Sub Clock(ByVal args() As String)
        Dim t As New SysTime.SysTime()
        ' settime takes hours, minutes and seconds; setdate takes month, day and year.
        If args(0) = "settime" Then t.SetTime(CInt(args(1)), CInt(args(2)), CInt(args(3)))
        If args(0) = "setdate" Then t.SetDate(CInt(args(1)), CInt(args(2)), CInt(args(3)))
        Console.WriteLine(t.GetDate() & " " & t.GetTime())
    End Sub

    Private Sub RegexJob(ByVal args() As String)
        Dim r As New Regex.Regex(args(1))
        ' A fourth argument switches to replacement and prints the whole replaced text.
        If args.Length > 3 Then
            Console.WriteLine(r.Replace(args(2), args(3)))
            Return
        End If
        Dim m As New Regex.Match()
        m.Value = r.Match(args(2))
        ' Each NextMatch continues after the previous match, and the loop ends when no match is
        ' left.
        While m.Success
            Console.Write("match """ & m.String & """ at " & m.Index)
            ' Group 0 is the whole match, already printed, so groups start at 1.
            For g As Integer = 1 To m.Value.Groups.Count - 1
                Console.Write(" group " & g & " """ & m.GetGroup(g) & """")
            Next
            Console.WriteLine()
            m.Value = m.NextMatch()
        End While
    End Sub

    ' A window holding the CSV: a click on a column sorts it, a selected row is printed, and the
    ' context menu saves the rows back.
    Private Sub ListViewJob(ByVal file As String)
        Dim frm As New Form() With {.Text = "ListView " & file, .Width = 420, .Height = 300}
        Dim lv As New ListView.Listview(frm, 0, 0, 400, 260)
        lv.FullRowSelect = True
        ' Column names come from the file's first line split on commas, each 100 wide.
        For Each column As String In IO.File.ReadAllLines(file)(0).Split(","c)
            lv.AddColumn(column, 100, 0, True)
        Next
        lv.LoadCSV(file, ","c, True, False)
        lv.AddContextMenu("Save")
        AddHandler lv.SelectionChanged, Sub(s, e)
                                            Dim cells As New List(Of String)
                                            For c As Integer = 0 To lv.ColCount - 1
                                                ' Cells are read by column name for the selected
                                                ' row.
                                                cells.Add(lv.Cellget(lv.ColName(c), lv.SelectedRow))
                                            Next
                                            Console.WriteLine("row " & lv.SelectedRow & ": " & String.Join(", ", cells))
                                        End Sub
        AddHandler lv.ContextClick, Sub(s, e)
                                        ' Saving overwrites the file that was loaded.
                                        lv.SaveCSV(file, ","c, True)
                                        Console.WriteLine("saved " & lv.RowCount & " rows to " & file)
                                    End Sub
        ' Application.Run blocks until the form is closed.
        Application.Run(frm)
    End Sub
End Module
