Imports System.Drawing

Public Class ListViewTests
    ''' <summary>
    ''' The control is placed on a new form at 0,0 with size 200×100, and the form is shown; each
    ''' test closes it when done.
    ''' </summary>
    Private Shared Function NewList(ByRef frm As Form) As ListView.Listview
        frm = New Form()
        Dim lv As New ListView.Listview(frm, 0, 0, 200, 100)
        frm.Show()
        Return lv
    End Function

    <Fact>
    Public Sub ColumnsRowsCsvSortChecksAndSelection()
        Dim frm As Form = Nothing
        Dim lv As ListView.Listview = NewList(frm)
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        Dim csv As String = Path.Combine(dir, "in.csv")
        File.WriteAllText(csv, "Name,Qty" & vbCrLf & "pear,10" & vbCrLf & """a,b"",9" & vbCrLf & "fig,100" & vbCrLf)
        ' Here the header row named the columns (Name, Qty), and the quoted "a,b" stayed as one
        ' cell.
        lv.LoadCSV(csv, ","c, True, True)
        Assert.Equal(2, lv.ColCount)
        Assert.Equal("Qty", lv.ColName(1))
        Assert.Equal(3, lv.RowCount)
        Assert.Equal("a,b", lv.Cellget("Name", 1))
        lv.AddRow("kiwi", "1")
        ' A column added after loading still raises the count, to 3.
        lv.AddColumn("Sorted", 50, 1, True)
        Assert.Equal(3, lv.ColCount)

        Dim out As String = Path.Combine(dir, "out.csv")
        ' After Clear, only the two columns added next exist, as SaveCSV shows by writing just
        ' Name,Qty.
        lv.Clear()
        lv.AddColumn("Name", 60, 0, True)
        lv.AddColumn("Qty", 60, 2, True)
        lv.LoadCSV(csv, ","c, True, False)
        lv.SaveCSV(out, ","c, True)
        ' Saving quotes the field that contains the separator again, so the file comes back
        ' unchanged.
        Assert.Equal("Name,Qty" & vbCrLf & "pear,10" & vbCrLf & """a,b"",9" & vbCrLf & "fig,100" & vbCrLf, File.ReadAllText(out))

        ' The order is 9, 10, 100, so Qty sorts as numbers; as text, "10" would come before "9".
        lv.TableSort("Qty ASC")
        Assert.Equal("a,b", lv.Cellget("Name", 0))
        Assert.Equal("fig", lv.Cellget("Name", 2))
        ' Descending by Name puts pear first, then fig, then a,b.
        lv.TableSort("Name DESC")
        Assert.Equal("pear", lv.Cellget("Name", 0))

        ' While CheckBoxes is off, CheckRow has no effect.
        lv.CheckRow(0)
        Assert.False(lv.CheckedRow(0))
        lv.CheckBoxes = True
        lv.CheckRow(0) : lv.CheckRow(2)
        Assert.True(lv.CheckedRow(0))
        ' Rows 0 and 2 (pear and a,b) were checked and are removed, which leaves only fig.
        lv.RemoveCheckedRows()
        Assert.Equal(1, lv.RowCount)
        Assert.Equal("fig", lv.Cellget("Name", 0))

        Dim events As Integer = 0
        AddHandler lv.SelectionChanged, Sub(s, e) events += 1
        lv.AddRow("kiwi", "1")
        ' An index past the last row selects the last row, 1, and raises SelectionChanged.
        lv.SelectRow(5)
        Assert.Equal(1, lv.SelectedRow)
        Assert.True(events > 0)
        frm.Close()
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub QuotedFieldsCurrencySortAndAFailedLoad()
        Dim frm As Form = Nothing
        Dim lv As ListView.Listview = NewList(frm)
        For Each column As String In {"Name", "Qty", "Note"}
            ' All three columns use sort type 0 with ClickSort on.
            lv.AddColumn(column, 60, 0, True)
        Next
        Dim money As String = Globalization.NumberFormatInfo.CurrentInfo.CurrencySymbol
        Dim csv As String = Path.GetTempFileName()
        ' The cells carry the currency symbol and quotes doubled inside quoted fields.
        File.WriteAllText(csv, "Name,Qty,Note" & vbCrLf & """fig""," & money & "10,""a """"big"""", one""" & vbCrLf & """x,y,z""," & money & "9,""last""" & vbCrLf)
        lv.LoadCSV(csv, ","c, True, False)
        ' A doubled quote inside a quoted field becomes one quote, and separators inside quotes
        ' stay part of the cell.
        Assert.Equal({"fig", money & "10", "a ""big"", one", "x,y,z", money & "9", "last"},
                     {lv.Cellget("Name", 0), lv.Cellget("Qty", 0), lv.Cellget("Note", 0), lv.Cellget("Name", 1), lv.Cellget("Qty", 1), lv.Cellget("Note", 1)})
        ' Text order would put the 10 first; here the row with 9 comes first, so values with a
        ' currency symbol compare as numbers.
        lv.TableSort("Qty ASC")
        Assert.Equal("x,y,z", lv.Cellget("Name", 0))

        ' A file that fails to load is closed again and the cursor is back to normal.
        File.WriteAllText(csv, "")
        ' An empty file makes this load throw.
        Assert.Throws(Of NullReferenceException)(Sub() lv.LoadCSV(csv, ","c, True, True))
        Assert.Equal(Cursors.Default, Cursor.Current)
        ' Opening with FileShare.None only succeeds if LoadCSV has closed its handle.
        File.Open(csv, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        File.Delete(csv)
        frm.Close()
    End Sub

    <Fact>
    Public Sub RowColoursCellsWidthsAndContextMenu()
        Dim frm As Form = Nothing
        Dim lv As ListView.Listview = NewList(frm)
        lv.AddColumn("A", 40)
        lv.AddColumn("B", 40)
        ' With a sort type of 7, AddColumn adds nothing, and the count stays at 2.
        lv.AddColumn("C", 40, 7)
        Assert.Equal(2, lv.ColCount)
        lv.AddRow("only")
        ' A row with fewer cells than there are columns is refused, while extra cells, as in the
        ' next line, are dropped.
        Assert.Equal(0, lv.RowCount)
        lv.AddRow("1", "x", "dropped")
        lv.AddRow("2", "y")
        lv.AddRow("3", "z")
        Dim items As System.Windows.Forms.ListView.ListViewItemCollection = CType(frm.Controls(0), System.Windows.Forms.ListView).Items
        ' New rows alternate between white and light blue.
        Assert.Equal(Color.White, items(0).BackColor)
        Assert.Equal(Color.LightBlue, items(1).BackColor)
        lv.SetRowColor(Color.Red, Nothing)
        lv.RemoveRow(0)
        ' After SetRowColor and a removal, row 0 is white and row 1 is red.
        Assert.Equal(Color.White, items(0).BackColor)
        Assert.Equal(Color.Red, items(1).BackColor)
        ' Removing a row index that does not exist is ignored.
        lv.RemoveRow(9)
        Assert.Equal(2, lv.RowCount)
        lv.Cellset("B", 1, "w")
        Assert.Equal("w", lv.Cellget("B", 1))
        ' An unknown column name reads the first column, so row 1 gives "3".
        Assert.Equal("3", lv.Cellget("missing", 1))
        lv.ColWidthSet("B", 77)
        Assert.Equal(77, lv.ColWidthget("B"))
        ' A column index out of range gives an empty string.
        Assert.Equal("", lv.ColName(5))
        lv.FontSize = 0
        ' The font size never goes below 1.
        Assert.Equal(1, lv.FontSize)
        ' Columns made without ClickSort are not sorted.
        lv.TableSort("A DESC")
        Assert.Equal("2", lv.Cellget("A", 0))
        ' The sort text needs a column and a direction separated by a space; "A" alone throws.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() lv.TableSort("A"))

        Dim clicked As String = Nothing
        AddHandler lv.ContextClick, Sub(s, e) clicked = lv.SelectedContextMenu
        lv.AddContextMenu("Save")
        ' Clicking the menu item raises ContextClick, and SelectedContextMenu then holds the
        ' item's text.
        CType(frm.Controls(0), System.Windows.Forms.ListView).ContextMenu.MenuItems(0).PerformClick()
        Assert.Equal("Save", clicked)
        lv.RemoveAllRows()
        Assert.Equal(0, lv.RowCount)
        frm.Close()
    End Sub
End Class
