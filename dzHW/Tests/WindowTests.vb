''' <summary>
''' Checks the hw window functions against a real form with a unique title. The form is shown, found
''' by title and class, renamed, moved, hidden and shown, raised, walked, given window longs and
''' finally closed with a posted message. WaitFor pumps this thread's message loop between checks,
''' because the test thread owns the form and its changes only take effect as messages are
''' processed. Closing comes last, since the handle is gone after it.
''' </summary>
Public Class WindowTests
    ' Runs the message loop until the condition holds, five seconds at most.
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        ' The deadline is fixed once, so the whole wait is five seconds however long each check
        ' takes.
        Dim until As Date = Now.AddSeconds(5)
        While Now < until
            ' Without DoEvents the form would never handle its pending messages, and every
            ' condition would time out.
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(10)
        End While
        Return False
    End Function

    <Fact>
    Public Sub FindReadChangeMoveHideRaiseWalkAndClose()
        ' The 32 hex digits from the "N" format keep any other window from matching this title.
        Dim title As String = "dzHW test " & Guid.NewGuid().ToString("N")
        Dim frm As New Form() With {.Text = title, .StartPosition = FormStartPosition.Manual, .Left = 30, .Top = 40, .Width = 200, .Height = 150}
        Dim closed As Boolean = False
        AddHandler frm.FormClosed, Sub(s, e) closed = True
        frm.Show()
        Dim hw As New dzHW.dzHW()
        ' The handle is looked up again inside the condition, because the window may not exist on
        ' the first checks.
        Assert.True(WaitFor(Function() hw.IsWindowVisible(hw.GetWindowHandle("NULL", title))))
        Dim h As Integer = hw.GetWindowHandle("NULL", title)
        Assert.Equal(title, hw.GetWindowText(h, 256))
        ' A limit of 10 returns only 9 characters, "dzHW test", so the limit counts one slot
        ' beyond the text.
        Assert.Equal(title.Substring(0, 9), hw.GetWindowText(h, 10))
        Dim cls As String = hw.GetClassName(h, 256)
        Assert.NotEqual("", cls)
        Assert.Equal(h, hw.GetWindowHandle(cls, title))
        Assert.Equal(0, hw.GetWindowHandle("NULL", title & "x"))
        Assert.True(hw.IsWindow(h))
        ' A top-level form reports 0 as its parent.
        Assert.Equal(0, hw.GetParent(h))

        Assert.NotEqual("0", hw.SetWindowText(h, "renamed " & title))
        Assert.Equal("renamed " & title, hw.GetWindowText(h, 256))
        hw.SetWindowText(h, title)

        Assert.NotEqual(0, hw.SetWindowPos(h, 0, 70, 80, 220, 160, 0))
        Assert.True(WaitFor(Function() hw.GetWindowRect(h)(0) = 70))
        ' Moving to 70,80 with size 220 by 160 gives right 70 + 220 = 290 and bottom 80 + 160 =
        ' 240, plus a fifth element of 0.
        Assert.Equal(New Integer() {70, 80, 290, 240, 0}, hw.GetWindowRect(h))
        Dim child As Integer = hw.GetWindowChild(h)
        Assert.Equal(h, hw.GetParent(child))

        Assert.NotEqual(0, hw.ShowWindow(h, 0))
        ' Command 0 is shown to hide the window and command 5 to show it again.
        Assert.True(WaitFor(Function() Not hw.IsWindowVisible(h)))
        Assert.NotEqual(0, hw.ShowWindow(h, 5))
        Assert.True(WaitFor(Function() hw.IsWindowVisible(h)))
        Assert.True(hw.BringWindowToFront(title))
        Assert.False(hw.BringWindowToFront(title & "x"))
        Assert.False(hw.BringWindowToFrontC("no such class here"))
        Assert.Equal(h, hw.GetActiveWindowHandle())

        ' The walk starts at the form itself and follows each next handle until 0.
        Dim w As Integer = hw.GetWindowFirst(h)
        Assert.Equal(h, w)
        Dim seen As Integer = 0
        While w <> 0
            seen += 1
            w = hw.GetWindowNext(w)
        End While
        Assert.True(seen >= 1)

        ' Each set returns the previous value: 0 at first, then 77. Index 8 was never set and
        ' reads 0.
        Assert.Equal(0, hw.SetWindowLong(h, 4, 77))
        Assert.Equal(77, hw.SetWindowLong(h, 4, 78))
        Assert.Equal(78, hw.GetWindowLong(h, 4))
        Assert.Equal(0, hw.GetWindowLong(h, 8))

        ' Only message &H10 is shown to post and close the form; &H11 reports False.
        Assert.False(hw.PostMessageToWindow(title, &H10 + 1, 0, 0))
        Assert.True(hw.PostMessageToWindow(title, &H10, 0, 0))
        Assert.True(WaitFor(Function() closed))
        Assert.False(hw.PostMessageToWindowC("no such class here", &H10, 0, 0))
        Assert.False(hw.IsWindow(0))
    End Sub
End Class
