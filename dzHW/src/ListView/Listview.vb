' Builds a Windows Forms ListView in detail view inside a given parent control and drives it
' through plain methods for columns, rows, cells, checkboxes, CSV import and export, and column
' sorting. Selection changes and context-menu clicks on the inner control are raised again as
' SelectionChanged and ContextClick. The sender of each is a two-element array holding this
' wrapper and the event's name. The field selecteditem is shared state: selection changes,
' SelectRow, RemoveRow, the clear methods and sorting write it, and SelectedRow and SelectRow read
' it. Adding, removing, loading and sorting rows end by recoloring all rows alternately, and
' name-based column lookups go through ColNumber.
Imports System.drawing
Imports system.IO
Imports System.Text

Namespace ListView
    Public Class Listview
        Implements IDisposable
        ''' <summary>
        ''' Declared WithEvents so the Handles clauses on the MouseUp, SelectedIndexChanged and
        ''' ColumnClick handlers below attach to this control.
        ''' </summary>
        Private WithEvents LV As System.Windows.Forms.ListView
        Public Event SelectionChanged As EventHandler
        ''' <summary>
        ''' Built once in the constructor as {Me, "SelectionChanged"} and passed as the sender of
        ''' SelectionChanged, so a handler receives an Object array rather than the wrapper itself.
        ''' </summary>
        Private eventClickObject() As Object
        ''' <summary>
        ''' Row index the wrapper believes is selected. SelectRow uses it to deselect the previous
        ''' row before selecting the new one.
        ''' </summary>
        Private selecteditem As Integer
        ''' <summary>
        ''' After a selection change this holds 0 or 1, because the scan stops at the first selected
        ''' row.
        ''' </summary>
        Private selectnummer As Integer
        ''' <summary>
        ''' ZeileEinfarben paints odd-indexed rows with Color1 and even-indexed rows, starting at
        ''' row 0, with Color2.
        ''' </summary>
        Private Color1 As Color
        Private Color2 As Color
        ''' <summary>
        ''' Sender passed with ContextClick, built as {Me, "ContextClick"}.
        ''' </summary>
        Private ContextMenuClick() As Object
        Private WithEvents ContextMenu1 As ContextMenu
        Public Event ContextClick As EventHandler
        ''' <summary>
        ''' Text of the menu item clicked last. It stays set until the next click, and
        ''' SelectedContextMenu returns it.
        ''' </summary>
        Private ContextMenuText As String

        ''' <summary>
        ''' Column header that remembers the direction of its last sort. Only columns added with
        ''' ClickSort are of this type, and the sort code needs that type to sort a column.
        ''' </summary>
        Public Class ColHeader
            Inherits ColumnHeader
            ''' <summary>
            ''' A column click sorts with the opposite of this value and then stores that opposite,
            ''' so successive clicks alternate direction.
            ''' </summary>
            Public ascending As Boolean
            Public Sub New(ByVal text As String, ByVal width As Integer, ByVal align As HorizontalAlignment, ByVal asc As Boolean)
                Me.text = text
                Me.width = width
                Me.textAlign = align
                Me.ascending = asc
            End Sub
        End Class
      
        ''' <summary>
        ''' Pairs a row with the index of the column being sorted so the comparer can read that
        ''' row's cell text.
        ''' </summary>
        Public Class SortWrapper
           Friend sortItem As ListViewItem
           Friend sortColumn As Integer
            Public Sub New(ByVal Item As ListViewItem, ByVal iColumn As Integer)
                Me.sortItem = Item
                Me.sortColumn = iColumn
            End Sub
            Private ReadOnly Property Text() As String
                Get
                    Return sortItem.SubItems(sortColumn).Text
                End Get
            End Property

            Public Class SortComparer
               Implements IComparer
                Private ascending As Boolean
                Public Sub New(ByVal asc As Boolean)
                    ascending = asc
                End Sub
                ''' <summary>
                ''' When both cells parse as numbers they are compared as Doubles, and otherwise as
                ''' strings. Example: "10" against "9" gives 1 numerically, whereas as text "10"
                ''' would sort first. "10" against "abc" falls back to text comparison.
                ''' </summary>
                Private Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                    Dim itemx As SortWrapper = DirectCast(x, SortWrapper)
                    Dim itemy As SortWrapper = DirectCast(y, SortWrapper)
                    Dim myx As String = itemx.sortItem.SubItems(itemx.sortColumn).Text
                    Dim myy As String = itemy.sortItem.SubItems(itemy.sortColumn).Text
                    If IsNumeric(myx) And IsNumeric(myy) Then
                        'numeric sorting
                        Dim xd As Double = CDbl(myx)
                        Dim yd As Double = CDbl(myy)
                        Dim res As Integer = 0
                        If xd > yd Then
                            res = 1
                        ElseIf xd < yd Then
                            res = -1
                        End If
                        ' Multiplying by -1 for descending reverses the order without a second
                        ' comparison path.
                        Return res * (IIf(ascending, 1, -1))
                    End If
                    Return myx.CompareTo(myy) * (IIf(ascending, 1, -1))
                End Function
            End Class
        End Class

        ''' <summary>
        ''' Places the new list at the given position and size inside FormName. It sets the default
        ''' alternating colors to LightBlue and White and attaches a context menu that stays empty
        ''' until AddContextMenu is called.
        ''' </summary>
        Public Sub New(ByVal FormName As Control, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
            LV = New System.Windows.Forms.ListView
            With LV
                .View = View.Details
                .Left = Left
                .Top = Top
                .Width = Width
                .Height = Height
            End With
            Color1 = Color.LightBlue
            Color2 = color.White
            FormName.Controls.Add(LV)
            eventClickObject = New Object() {Me, "SelectionChanged"}
            ContextMenu1 = New ContextMenu
            LV.ContextMenu = ContextMenu1
            ContextMenuClick = New Object() {Me, "ContextClick"}
        End Sub
#Region "ContextMenu"
        ''' <summary>
        ''' Appends one item per call. All items share CMenuClick, which tells them apart only by
        ''' their text, so two items with the same text cannot be distinguished.
        ''' </summary>
        Public Sub AddContextMenu(ByVal Menue As String)
            Dim X As New MenuItem
            X.Text = Menue
            ContextMenu1.MenuItems.Add(X)
            AddHandler X.Click, AddressOf CMenuClick
        End Sub
        ''' <summary>
        ''' Stores the clicked item's text before raising ContextClick, so a handler can read
        ''' SelectedContextMenu.
        ''' </summary>
        Private Sub CMenuClick(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim ITEM As MenuItem = CType(sender, MenuItem)
            ContextMenuText = ITEM.Text
            RaiseEvent ContextClick(ContextMenuClick, Nothing)
        End Sub
        Public ReadOnly Property SelectedContextMenu() As String
            Get
                Return ContextMenuText
            End Get
        End Property
        ''' <summary>
        ''' On right-button release the menu opens at the pointer position, given relative to the
        ''' list.
        ''' </summary>
        Private Sub LV_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LV.MouseUp
            If e.Button = MouseButtons.Right Then
                ContextMenu1.Show(LV, New Point(e.X, e.Y))
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Records the index of the first selected row. When nothing is selected, selecteditem
        ''' keeps its previous value. Exceptions thrown by SelectionChanged subscribers are caught
        ''' and discarded here.
        ''' </summary>
        Private Sub LV_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LV.SelectedIndexChanged
            Dim lvi As New ListViewItem
            selectnummer = 0
            For Each lvi In Me.LV.Items
                If lvi.Selected Then
                    selectnummer += 1
                    selecteditem = lvi.Index
                    Exit For
                End If
            Next
            Try
               RaiseEvent SelectionChanged(eventClickObject, Nothing)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' An argument equal to the default Color leaves that color unchanged. Existing rows are
        ''' not repainted until the next add, remove, load or sort.
        ''' </summary>
        Public Sub SetRowColor(ByVal RowColor1 As Color, ByVal RowColor2 As Color)
            If RowColor1 <> Nothing Then
                Color1 = RowColor1
            End If
            If RowColor2 <> Nothing Then
                Color2 = RowColor2
            End If
        End Sub
        ''' <summary>
        ''' TextAlignment 0 is left, 1 is right and 2 is center; any other value adds no column. A
        ''' width of -2 makes Windows Forms size the column to its header. With ClickSort the header
        ''' starts as ascending, so the first click on it sorts descending.
        ''' </summary>
        Public Sub AddColumn(ByVal Text As String, Optional ByVal ColumnWidth As Integer = -2, Optional ByVal TextAlignment As Integer = 0, Optional ByVal ClickSort As Boolean = False)
            ' Add a column to a ListView control, giving its width and optionally its textalignment and whether it can be clicked for sorting.

            If ClickSort Then
                If TextAlignment = 0 Then
                    Me.LV.Columns.Add(New ColHeader(Text, ColumnWidth, HorizontalAlignment.Left, True))
                ElseIf TextAlignment = 1 Then
                    Me.LV.Columns.Add(New ColHeader(Text, ColumnWidth, HorizontalAlignment.Right, True))
                ElseIf TextAlignment = 2 Then
                    Me.LV.Columns.Add(New ColHeader(Text, ColumnWidth, HorizontalAlignment.Center, True))
                End If
            Else
                If TextAlignment = 0 Then
                    Me.LV.Columns.Add(Text, ColumnWidth, HorizontalAlignment.Left)
                ElseIf TextAlignment = 1 Then
                    Me.LV.Columns.Add(Text, ColumnWidth, HorizontalAlignment.Right)
                ElseIf TextAlignment = 2 Then
                    Me.LV.Columns.Add(Text, ColumnWidth, HorizontalAlignment.Center)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only a call with two or more values adds a row, because UBound of a single-element array
        ''' is 0; a lone value still triggers recoloring. Values beyond the column count are
        ''' dropped. Example: with 3 columns, AddRow("a","b","c","d") stores a, b and c.
        ''' </summary>
        Public Sub AddRow(ByVal ParamArray Celle() As String) 'Ich initialisiere eine Variable k vom Typ Integer, 
            ' um sie weiter unten in einer Schleife als Zähler zu benutzen. 
            Dim k As Integer = 0

            ' Mit UBound () emittelt der Compiler die höchste verwendbare Indexposition der Variablen, 
            ' oder anders, die tatsächliche Anzahl Elemente
            ' und stellt dann fest, ob es sich um eine mehrdimensionale Variable handelt oder nicht
            ' ist das Ergebnis von UBound () größer null dann
            If UBound(Celle) > 0 Then
                Dim IRItem As ListViewItem

                ' Ist der erste Wert des Parameter Arrays Grösser Null dann
                ' Ein neues ListViewItem wird als ListView hinzugefügt
                ' und mit diesem Wert initialisiert
                IRItem = Me.LV.Items.Add(New ListViewItem(Celle(0)))

                ' Für alle weitern Werte im Parameter Array wird nun 
                ' ein neues ListViewSubitem mit diesem Wert erstellt und
                ' zu der ListView hinzugefügt
                For k = 1 To Me.LV.Columns.Count - 1
                    ' A row given fewer values than there are columns gets fewer subitems, not
                    ' empty ones.
                    If k <= UBound(Celle) Then
                        IRItem.SubItems.Add(Celle(k))
                    End If
                Next
                IRItem = Nothing
            End If

            ZeileEinfarben()
        End Sub

        ''' <summary>
        ''' Indexes outside the item range are ignored. After a removal, selecteditem points to the
        ''' row before the removed one, or to 0, whichever row was actually selected. Example:
        ''' removing row 5 sets it to 4.
        ''' </summary>
        Public Sub RemoveRow(ByVal Index As Integer)
            If (Index >= 0 And Index < Me.LV.Items.Count) Then
                Me.LV.Items.RemoveAt(Index)
                If Index > 0 Then
                    selecteditem = Index - 1
                Else
                    selecteditem = 0
                End If
                ZeileEinfarben()
            End If
        End Sub

        ''' <summary>
        ''' Appends to the rows already present without clearing them. With HeaderExist the first
        ''' line is consumed, and it becomes left-aligned, non-sortable columns only when
        ''' CreateColumns is also true. As in AddRow, fields beyond the column count are dropped.
        ''' </summary>
        Public Sub LoadCSV(ByVal Filename As String, ByVal Separator As Char, ByVal HeaderExist As Boolean, ByVal CreateColumns As Boolean)
            ' Load data from a CSV file into the ListView control.

            Dim Lesen As New StreamReader(Filename, System.Text.Encoding.UTF8)
            Dim Zeile As String = ""
            Dim Pos As Integer
            Dim MyFelder() As String
            Dim k As Integer
            Dim MyListView As ListViewItem
            ' Chr(34) is the double quote that marks a quoted CSV field.
            Dim HT As Char = Chr(34)                            'Anführungszeichen

            CursorBusy(True)
            Try
                If HeaderExist Then
                    Zeile = Lesen.ReadLine()
                    If CreateColumns Then
                        MyFelder = Zeile.Split(Separator)
                        For k = 0 To UBound(MyFelder)
                            AddColumn(MyFelder(k), -3, 0, False)    '-3=Auto  0=Left  False=NoSort
                        Next k
                    End If
                End If

                ' Suspends repainting while rows are added. The matching EndUpdate sits in the
                ' Finally block so it runs even on failure.
                LV.BeginUpdate()
                Do
                    Zeile = Lesen.ReadLine()
                    If Not Zeile Is Nothing Then
                        MyFelder = Zeile.Split(Separator)
                        ' Sized to the raw split count. When quoted fields are merged, fewer
                        ' entries are filled and the last slots stay unset.
                        Dim MyFelderBack(UBound(MyFelder)) As String
                        k = 0
                        Dim i As Integer = 0
                        Do
                            ' InStr is 1-based, so Pos = 1 means the field begins with a quote.
                            Pos = InStr(MyFelder(k), HT, CompareMethod.Text)
                            ' Quote merging applies only with a comma separator. A field starting
                            ' with a quote is joined with the next fields until its quotes pair up,
                            ' which rejoins the commas inside quotes; then the enclosing quotes are
                            ' removed and a doubled quote becomes one, as SaveCSV writes them.
                            ' Example: a,"b,c",d splits into a / "b / c" / d and becomes a / b,c / d.
                            If Pos <> 1 Or Separator <> "," Then
                                MyFelderBack(i) = MyFelder(k)       'Wenn kein " vorne => Übertragen
                            Else
                                'Sonst Felder bis zum schließenden " verbinden und " entfernen
                                MyFelderBack(i) = MyFelder(k)
                                ' The number of quotes is the length difference after removing
                                ' them; an odd count means the quoted field is still open.
                                ' Example: "b has one quote, so ,c" is appended to give "b,c",
                                ' which has two quotes and ends the loop. The k bound stops at the
                                ' last raw field.
                                While (Len(MyFelderBack(i)) - Len(Replace(MyFelderBack(i), HT, ""))) Mod 2 = 1 And k < UBound(MyFelder)
                                    k += 1
                                    MyFelderBack(i) &= Separator & MyFelder(k)
                                End While
                                ' Mid from position 2 with length Len-2 drops the outer quotes.
                                ' Math.Max keeps the length at 0 for a field that is a lone quote,
                                ' which yields an empty string.
                                MyFelderBack(i) = Replace(Mid(MyFelderBack(i), 2, Math.Max(0, Len(MyFelderBack(i)) - 2)), HT & HT, HT)
                            End If
                            i += 1
                            k += 1
                        Loop Until k > UBound(MyFelder)

                        ' The first field becomes the row's item text and the rest become
                        ' subitems.
                        MyListView = LV.Items.Add(New ListViewItem(MyFelderBack(0)))
                        For i = 1 To LV.Columns.Count - 1
                            If i <= UBound(MyFelderBack) Then
                                MyListView.SubItems.Add(MyFelderBack(i))
                            End If
                        Next
                        MyListView = Nothing
                    End If
                Loop Until Zeile Is Nothing
            Finally
                ' A line that fails to load still closes the file, ends the list's update and
                ' resets the cursor.
                Lesen.Close()
                ZeileEinfarben()
                LV.EndUpdate()
                CursorBusy(False)
            End Try
        End Sub

        ''' <summary>
        ''' Quotes a field only if it contains a quote, CR, LF or the separator, doubles each inner
        ''' quote, and appends the separator. Example: ab"c becomes "ab"c", the inner quote at 3
        ''' gets a second one giving "ab""c", and the next search from 5 finds only the closing
        ''' quote at the last position, which the loop skips.
        ''' </summary>
        Private Function Word(ByVal Text As String, ByVal problemChars() As Char, ByVal sep As Char) As String
            If Text.IndexOfAny(problemChars) > -1 Then 'prüfen ob Sonderzeichen enthalten
                Text = ControlChars.Quote & Text & ControlChars.Quote
                'erstes vorkommen finden
                Dim firstQoute As Integer = Text.IndexOf(ControlChars.Quote, 1)
                While (firstQoute > -1 AndAlso firstQoute < Text.Length - 1)
                    'prüfen ob gefundene " nicht am ende steht
                    Text = Text.Insert(firstQoute, ControlChars.Quote) 'quote ohne erkennung insert aufrufen
                    firstQoute = Text.IndexOf(ControlChars.Quote, firstQoute + 2)
                End While
            End If
            Return Text & sep
        End Function 'Word
        ''' <summary>
        ''' Overwrites fileName as UTF-8. The whole text is built in a StringBuilder and written
        ''' once. Every row writes one cell per column, and lines end in CRLF.
        ''' </summary>
        Public Sub SaveCSV(ByVal fileName As String, ByVal sep As Char, ByVal includeHeader As Boolean)
            Dim i As Integer = 0
            'Variables
            Dim rows As Integer = Me.RowCount
            Dim cols As Integer = Me.ColCount
            Dim sb As New StringBuilder
            ' The characters that force a field to be quoted: quote, CR, LF and the chosen
            ' separator.
            Dim problemChars() As Char = (ControlChars.Quote & ControlChars.CrLf & sep).ToCharArray

            'Header Schreiben 
            Using sw As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                For i = 0 To cols - 1
                    If includeHeader Then sb.Append(Word(Me.LV.Columns(i).Text, problemChars, sep))
                Next

                If includeHeader Then
                    'Replace last separator with a carriage return
                    sb(sb.Length - 1) = ControlChars.Cr
                    sb.Append(ControlChars.Lf)
                End If
                For Each row As ListViewItem In Me.LV.Items
                    For i = 0 To cols - 1
                        sb.Append(Word(row.SubItems(i).Text, problemChars, sep))
                    Next
                    sb(sb.Length - 1) = ControlChars.Cr
                    sb.Append(ControlChars.Lf)
                Next
                sw.Write(sb)
            End Using
        End Sub
        ''' <summary>
        ''' The flag starts False, so row 0 gets Color2, row 1 Color1, row 2 Color2, and so on
        ''' through every item.
        ''' </summary>
        Private Sub ZeileEinfarben()
            Dim lvi As New ListViewItem
            Dim Farbe1 As Boolean
            For Each lvi In Me.LV.Items
                If Farbe1 Then
                    lvi.BackColor = Color1
                    Farbe1 = False
                Else
                    lvi.BackColor = Color2
                    Farbe1 = True
                End If
            Next
        End Sub

        ''' <summary>
        ''' ListView.Clear removes rows as well as columns.
        ''' </summary>
        Public Sub Clear()
            ' Entfernt alle Spalten aus dem ListView Control
            LV.Clear()
            selecteditem = 0
        End Sub
        ''' <summary>
        ''' Keeps the columns. No recoloring is needed because no rows remain.
        ''' </summary>
        Public Sub RemoveAllRows()
            ' Entfernt alle Zeilen aus dem ListView Control
            LV.Items.Clear()
            selecteditem = 0
        End Sub

        ''' <summary>
        ''' Walks from the last row down to 0, so each removal shifts only rows already visited.
        ''' Each removal goes through RemoveRow, which also recolors and moves selecteditem.
        ''' </summary>
        Public Sub RemoveCheckedRows()
            ' Entfernt nur die vorhanden aktivierten Zeilen
            ' aus dem ListView Control

            Dim k As Integer
            k = LV.Items.Count
            If k > 0 Then
                Do
                    k -= 1
                    If LV.Items(k).Checked Then
                        RemoveRow(k)
                    End If
                Loop Until k = 0
            End If
        End Sub
        ''' <summary>
        ''' RowNumber must be a valid item index.
        ''' </summary>
        Function CheckedRow(ByVal RowNumber As Integer) As Boolean
            'Gib zurück: True o.False 
            Return LV.Items(RowNumber).Checked
        End Function

        ''' <summary>
        ''' The column is found by header text through ColNumber, so an unknown name reads column 0.
        ''' The row must have a subitem at that column.
        ''' </summary>
        Function Cellget(ByVal ColName As String, ByVal RowNumber As Integer) As String
            ' Gibt den Inhalt einer Zelle aus der ListView Gitternetz zurück.
            Dim LVItem As New ListViewItem
            Dim Suchcelle As String = ""

            LVItem = LV.Items(RowNumber)
            Suchcelle = LVItem.SubItems(ColNumber(ColName)).Text
            Return Suchcelle
        End Function

        ''' <summary>
        ''' Uses the same lookup as Cellget: an unknown column name writes into column 0.
        ''' </summary>
        Public Sub Cellset(ByVal ColName As String, ByVal RowNumber As Integer, ByVal Celle As String)
            ' Ersetzt alle vorhandenen Daten in einer Zelle mit neuen Daten

            Dim LVItem As New ListViewItem

            LVItem = LV.Items(RowNumber)
            LVItem.SubItems(ColNumber(ColName)).Text = Celle
        End Sub
        Public Function ColWidthget(ByVal ColName As String) As Integer
            'Holt die ColumnWidth 
            Dim Size As Integer
            Size = LV.Columns(ColNumber(ColName)).Width
            Return Size
        End Function

        Public Sub ColWidthSet(ByVal ColName As String, ByVal ColWidth As Integer)
            ' Setzt die ColumnWidth 
            LV.Columns(ColNumber(ColName)).Width = ColWidth
        End Sub

        ''' <summary>
        ''' Returns the first column whose header text equals ColName exactly. When nothing matches,
        ''' Num keeps its default and the result is 0.
        ''' </summary>
        Private Function ColNumber(ByVal ColName As String) As Integer
            Dim k As Integer
            Dim Num As Integer
            For k = 0 To LV.Columns.Count - 1
                If (LV.Columns(k).Text = ColName) Then
                    Num = k
                    Exit For
                End If
            Next
            Return Num
        End Function

        ''' <summary>
        ''' An index past the last column returns an empty string.
        ''' </summary>
        Public Function ColName(ByVal Index As Integer) As String
            ' Gibt den Namen einer Spalte der ListView zurück.
            Dim Einheit As String = ""

            If Index <= LV.Columns.Count - 1 Then
                Einheit = LV.Columns(Index).Text
            End If

            Return Einheit
        End Function

        Public Sub Focus()
            LV.Focus()
        End Sub


        ''' <summary>
        ''' Does nothing unless checkboxes are shown and the index is in range; UnCheckRow follows
        ''' the same rule.
        ''' </summary>
        Public Sub CheckRow(ByVal Index As Integer)
            ' Activate a Row of ListView.
            If LV.CheckBoxes Then
                If (Index >= 0 And Index < Me.LV.Items.Count) Then
                    Me.LV.Items.Item(Index).Checked = True
                End If
            End If
        End Sub
        Public Sub UnCheckRow(ByVal Index As Integer)
            ' UnCheck a Row of ListView.
            If LV.CheckBoxes Then
                If Index >= 0 And Index < Me.LV.Items.Count Then
                    Me.LV.Items.Item(Index).Checked = False
                End If
            End If
        End Sub

        Public Sub CheckAllRows() 'Alle Zeilen markieren(Activate all Rows) 
            CheckUnCheckRow(True)
        End Sub

        Public Sub UnCheckAllRows() 'Alle Zeilen demarkieren(Deactivate all Rows) 
            CheckUnCheckRow(False)
        End Sub

        ''' <summary>
        ''' Shared by CheckAllRows and UnCheckAllRows. It changes nothing while checkboxes are
        ''' hidden.
        ''' </summary>
        Private Sub CheckUnCheckRow(ByVal check As Boolean)
            Dim I As Integer
            If LV.CheckBoxes Then
                For I = 0 To Me.LV.Items.Count - 1
                    Me.LV.Items.Item(I).Checked = check
                Next
            End If
        End Sub


        Public ReadOnly Property ColCount() As Integer
            Get
                ' Get Total Column Numbers
                Return Me.LV.Columns.Count
            End Get
        End Property

        ' LEFT
        Public Property Left() As Integer
            Get
                Return Me.LV.Left
            End Get
            Set(ByVal Value As Integer)
                Me.LV.Left = Value
            End Set
        End Property

        ' TOP
        Public Property Top() As Integer
            Get
                Return Me.LV.Top
            End Get
            Set(ByVal Value As Integer)
                Me.LV.Top = Value
            End Set
        End Property

        ' WIDTH
        Public Property Width() As Integer
            Get
                Return Me.LV.Width
            End Get
            Set(ByVal Value As Integer)
                Me.LV.Width = Value
            End Set
        End Property

        ' HEIGHT
        Public Property Height() As Integer
            Get
                Return Me.LV.Height
            End Get
            Set(ByVal Value As Integer)
                Me.LV.Height = Value
            End Set
        End Property

        ' ENABLED
        Public Property Enabled() As Boolean
            Get
                Return Me.LV.Enabled
            End Get
            Set(ByVal Value As Boolean)
                Me.LV.Enabled = Value
            End Set
        End Property

        ' VISIBLE
        Public Property Visible() As Boolean
            Get
                Return Me.LV.Visible
            End Get
            Set(ByVal Value As Boolean)
                Me.LV.Visible = Value
            End Set
        End Property

        ' FULL ROW SELECTION
        Public Property FullRowSelect() As Boolean
            Get
                Return Me.LV.FullRowSelect
            End Get
            Set(ByVal Value As Boolean)
                Me.LV.FullRowSelect = Value
            End Set
        End Property

        ' FONT COLOR
        Public Property FontColor() As Color
            Get
                Return Me.LV.ForeColor
            End Get
            Set(ByVal Value As Color)
                Me.LV.ForeColor = Value
            End Set
        End Property

        ' FONT SIZE
        Public Property FontSize() As Integer
            Get
                ' Font size is a Single in points; CInt rounds it to the nearest whole number, so
                ' 8.25 reads as 8.
                Return CInt(Me.LV.Font.Size)
            End Get
            Set(ByVal Value As Integer)
                ' Sizes below 1 are raised to 1. The new font keeps the family but is always
                ' Regular, so bold or italic is lost.
                If (Value < 1) Then
                    Value = 1
                End If
                Me.LV.Font = New Font(Me.LV.Font.Name, Value, FontStyle.Regular)
            End Set
        End Property

        ' CHECKBOX
        Public Property CheckBoxes() As Boolean
            Get
                Return Me.LV.CheckBoxes
            End Get
            Set(ByVal Value As Boolean)
                Me.LV.CheckBoxes = Value
                ' Forces a repaint so the checkbox change shows at once.
                Me.LV.Update()
            End Set
        End Property

        ''' <summary>
        ''' Expects a column name and a direction separated by a space, such as "ID ASC". Any
        ''' direction other than exactly "ASC" sorts descending. The name goes through ColNumber,
        ''' and the column must be sortable. RowNr is passed as 0, so selecteditem ends at 0.
        ''' </summary>
        Public Sub TableSort(ByVal ColName As String)
            ' Sort Table Data according to Specific Coloumn Header name
            ' Eg.if Paramenter passed is ID then the table will be sorted in Ascending order according to ID column numbers

            Dim myArray() As String = ColName.Split(" "c)
            Dim Col As String = myArray(0)
            Dim Order As Boolean

            If myArray(1) = "ASC" Then
                Order = True
            Else
                Order = False
            End If

            SortColumn(ColNumber(Col), Order, 0)
        End Sub

        Public ReadOnly Property RowCount() As Integer
            Get
                ' Get Total Row Numbers
                Return Me.LV.Items.Count
            End Get
        End Property


        ''' <summary>
        ''' Rows past the end are clamped to the last row. The row recorded in selecteditem is
        ''' deselected first, and focus then moves to the list so the highlight is shown.
        ''' </summary>
        Public Sub SelectRow(ByVal Row As Integer)
            Dim RowNummer As Integer = Row
            If RowNummer > Me.LV.Items.Count - 1 Then
                RowNummer = Me.LV.Items.Count - 1
            End If

            Me.LV.Items(selecteditem).Selected = False
            Me.LV.Items.Item(RowNummer).Selected = True
            Me.LV.EnsureVisible(RowNummer)
            selecteditem = RowNummer
            Focus()
        End Sub

        ''' <summary>
        ''' Returns the tracked index, not a fresh query of the control.
        ''' </summary>
        Public ReadOnly Property SelectedRow() As Integer
            Get
                Return selecteditem
            End Get
        End Property
        ''' <summary>
        ''' Reports the four-part version of the assembly this code is compiled into.
        ''' </summary>
        Public Function DLLVersion() As String
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(4)
        End Function
        ''' <summary>
        ''' Shows a modal information box that includes the value of DLLVersion.
        ''' </summary>
        Public Sub About()
            MsgBox("Version: " & DLLVersion() & Chr(13) & "(Freeware-Version)" & _
                   Chr(13) & Chr(13) & "Control für Basic4ppc" & Chr(13) & _
                   "(www.basic4ppc.com)" & Chr(13) & Chr(13) & "Copyright © Marco Bianchi 2007" & Chr(13) & _
                   "marco.bianchi@vendor.example", _
                   MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "ListView")
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose
            If LV IsNot Nothing Then
                LV.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' Sorts the clicked column in the opposite of its stored direction, keeping selecteditem.
        ''' A plain column header fails the conversion to ColHeader, the exception is swallowed, and
        ''' the list stays unsorted.
        ''' </summary>
        Private Sub LV_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles LV.ColumnClick
            'Sort the items in the list in ascending or descending order.
            Try
                Dim col As ColHeader = LV.Columns(e.Column)
                SortColumn(e.Column, Not col.ascending, selecteditem)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Stores the direction on the header, wraps each row with the column index, sorts the
        ''' wrappers with SortComparer, and refills the list in that order. Afterwards selecteditem
        ''' is RowNr, or 0 when RowNr is not positive.
        ''' </summary>
        Private Sub SortColumn(ByVal Column As Integer, ByVal Sortmodus As Boolean, ByVal RowNr As Integer)
            ' Sort a ListView column'
            Dim col As ColHeader
            ' An invalid column index or a non-ColHeader column leaves the method before the
            ' cursor or the list is touched.
            Try
                col = LV.Columns(Column)
                col.ascending = Sortmodus
            Catch ex As Exception
                Exit Sub
            End Try
            Dim numItems As Integer = LV.Items.Count
            CursorBusy(True)
            LV.BeginUpdate()

            'Get the items from the collection into arraylist of sortwrapper items.
            Dim SortArray As New ArrayList
            Dim I As Integer
            For I = 0 To numItems - 1
                SortArray.Add(New SortWrapper(LV.Items(I), Column))
            Next

            'Sort the arraylist using our icomparer implementation which compares sortwrapper objects.
            SortArray.Sort(0, SortArray.Count, New SortWrapper.SortComparer(col.ascending))
            'Clear the list and add the sorted items from the array.
            LV.Items.Clear()
            For I = 0 To numItems - 1
                LV.Items.Add(DirectCast(SortArray(I), SortWrapper).sortItem)
            Next
            LV.EndUpdate()
            ZeileEinfarben()
            CursorBusy(False)
            If RowNr > 0 Then selecteditem = RowNr Else selecteditem = 0
        End Sub

        ''' <summary>
        ''' Sets the cursor for the current thread's UI: a wait cursor while loading or sorting and
        ''' the default cursor afterwards.
        ''' </summary>
        Private Sub CursorBusy(ByVal Start As Boolean)
            If Start Then
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Else
                System.Windows.Forms.Cursor.Current = Cursors.Default
            End If
        End Sub
        
    End Class
End Namespace
