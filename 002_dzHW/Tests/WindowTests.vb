Public Class WindowTests
    Private Shared Sub Pump(ByVal ms As Integer)
        Dim until As Date = Now.AddMilliseconds(ms)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    <Fact>
    Public Sub FindReadChangeMoveHideRaiseWalkAndClose()
        Dim title As String = "dzHW test " & Guid.NewGuid().ToString("N")
        Dim frm As New Form() With {.Text = title, .StartPosition = FormStartPosition.Manual, .Left = 30, .Top = 40, .Width = 200, .Height = 150}
        Dim closed As Boolean = False
        AddHandler frm.FormClosed, Sub(s, e) closed = True
        frm.Show()
        Pump(300)
        Dim hw As New dzHW.dzHW()
        Dim h As Integer = hw.GetWindowHandle("NULL", title)
        Assert.NotEqual(0, h)
        Assert.Equal(title, hw.GetWindowText(h, 256))
        Assert.Equal(title.Substring(0, 9), hw.GetWindowText(h, 10))
        Dim cls As String = hw.GetClassName(h, 256)
        Assert.NotEqual("", cls)
        Assert.Equal(h, hw.GetWindowHandle(cls, title))
        Assert.Equal(0, hw.GetWindowHandle("NULL", title & "x"))
        Assert.True(hw.IsWindow(h))
        Assert.True(hw.IsWindowVisible(h))
        Assert.Equal(0, hw.GetParent(h))

        Assert.NotEqual("0", hw.SetWindowText(h, "renamed " & title))
        Assert.Equal("renamed " & title, hw.GetWindowText(h, 256))
        hw.SetWindowText(h, title)

        Assert.NotEqual(0, hw.SetWindowPos(h, 0, 70, 80, 220, 160, 0))
        Pump(200)
        Dim r As Integer() = hw.GetWindowRect(h)
        Assert.Equal(New Integer() {70, 80, 290, 240, 0}, r)
        Dim child As Integer = hw.GetWindowChild(h)
        Assert.Equal(h, hw.GetParent(child))

        Assert.NotEqual(0, hw.ShowWindow(h, 0))
        Pump(100)
        Assert.False(hw.IsWindowVisible(h))
        Assert.NotEqual(0, hw.ShowWindow(h, 5))
        Pump(100)
        Assert.True(hw.IsWindowVisible(h))
        Assert.True(hw.BringWindowToFront(title))
        Assert.False(hw.BringWindowToFront(title & "x"))
        Assert.False(hw.BringWindowToFrontC("no such class here"))
        Assert.Equal(h, hw.GetActiveWindowHandle())

        Dim w As Integer = hw.GetWindowFirst(h)
        Assert.Equal(h, w)
        Dim seen As Integer = 0
        While w <> 0
            seen += 1
            w = hw.GetWindowNext(w)
        End While
        Assert.True(seen >= 1)

        Assert.Equal(0, hw.SetWindowLong(h, 4, 77))
        Assert.Equal(77, hw.SetWindowLong(h, 4, 78))
        Assert.Equal(78, hw.GetWindowLong(h, 4))
        Assert.Equal(0, hw.GetWindowLong(h, 8))

        Assert.False(hw.PostMessageToWindow(title, &H10 + 1, 0, 0))
        Assert.True(hw.PostMessageToWindow(title, &H10, 0, 0))
        Pump(500)
        Assert.True(closed)
        Assert.False(hw.PostMessageToWindowC("no such class here", &H10, 0, 0))
        Assert.False(hw.IsWindow(0))
    End Sub
End Class
