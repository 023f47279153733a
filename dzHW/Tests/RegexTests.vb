''' <summary>
''' Exercises the Regex and Match wrappers. A Match is filled by assigning a result to Value, and
''' NextMatch returns the next result to assign back, until Success turns False. The second test
''' checks the ways of giving options: two Booleans, an integer mask, and a mask out of range that
''' throws.
''' </summary>
Public Class RegexTests
    <Fact>
    Public Sub MatchGroupsNextMatchAndReplace()
        Dim r As New Regex.Regex("(\d+)-(\w+)")
        Dim m As New Regex.Match()
        m.Value = r.Match("a 12-ab, 7-c")
        Assert.True(m.Success)
        Assert.Equal("12-ab", m.String)
        Assert.Equal(2, m.Index)
        Assert.Equal(5, m.Length)
        Assert.Equal("12", m.GetGroup(1))
        Assert.Equal("ab", m.GetGroup(2))
        m.Value = m.NextMatch()
        Assert.Equal("7-c", m.GetGroup(0))
        m.Value = m.NextMatch()
        Assert.False(m.Success)
        Assert.True(r.IsMatch("x 1-y"))
        ' "$2" stands for the second group, so "12-ab" becomes "<ab>".
        Assert.Equal("a <ab>, <c>", r.Replace("a 12-ab, 7-c", "<$2>"))
    End Sub

    <Fact>
    Public Sub OptionsFlagsAndMask()
        Assert.False(New Regex.Regex("^b").IsMatch("A" & vbLf & "B"))
        ' Only with both Booleans True does "^b" match "B" at the start of the second line.
        Assert.True(New Regex.Regex("^b", True, True).IsMatch("A" & vbLf & "B"))
        Assert.False(New Regex.Regex("^b", True, False).IsMatch("A" & vbLf & "B"))
        Assert.False(New Regex.Regex("^b", False, True).IsMatch("A" & vbLf & "B"))
        ' A mask of 3 acts like both Booleans set to True.
        Assert.True(New Regex.Regex("^b", 3).IsMatch("A" & vbLf & "B"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Regex.Regex("a", &H10000))
    End Sub
End Class
