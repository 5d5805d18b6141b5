Imports System.ComponentModel
Imports System.Windows.Forms
Imports PriroLor.Util.Form
Imports PriroLor.Util.Misc

''' <summary>
''' Exercises CommonInputCheck's TextChanged validators, which write a corrected text back into the
''' box, and its key handlers, which accept or refuse a single character.
''' </summary>
Public Class UtilCommonInputCheckTests
    Public Sub New()
        Gate.Open()
    End Sub

    <Fact>
    Public Sub TextBoxesKeepValidIntegerHexAndStringText()
        ' Each validator is wired as the box's own TextChanged handler, so every correction it
        ' writes back raises TextChanged again and is checked once more, until a pass finds
        ' nothing to change.
        Dim int As New TextBox(), hex As New TextBox(), str As New TextBox(), passes As New List(Of Boolean)
        ' A result is added only after its call returns, so nested calls add theirs first. For
        ' "300x", the innermost pass sees "255" and adds True. The two outer passes had each
        ' rewritten the text, and each adds False, giving {True, False, False}.
        AddHandler int.TextChanged, Sub() passes.Add(CommonInputCheck.TextChangeIntValidation(int, 0, 255))
        ' Maximum length is 3 and minimum length is 2. "x0ABCD" loses the x and the leading zero
        ' and is cut to "ABC". "7" is padded with a zero to "07".
        AddHandler hex.TextChanged, Sub() CommonInputCheck.TextChangeHexValidation(hex, 3UI, 2UI)
        ' Maximum length is 4, with trimming. One pass trims "  abcdef " to "abcdef". That change
        ' fires another pass, which cuts the text to "abcd".
        AddHandler str.TextChanged, Sub() CommonInputCheck.TextChangeStringValidation(str, 4UI, True)
        int.Text = "300x"
        Assert.Equal("255", int.Text)
        Assert.Equal({True, False, False}, passes)
        hex.Text = "x0ABCD"
        Assert.Equal("ABC", hex.Text)
        hex.Text = "7"
        Assert.Equal("07", hex.Text)
        str.Text = "  abcdef "
        Assert.Equal("abcd", str.Text)
    End Sub

    ''' <summary>
    ''' The minus sign is refused only when unsigned is True. Backspace always gets through, and
    ''' letters never do.
    ''' </summary>
    <Theory>
    <InlineData("5", False, True)>
    <InlineData("-", False, True)>
    <InlineData("-", True, False)>
    <InlineData(vbBack, True, True)>
    <InlineData("a", False, False)>
    Public Sub KeyPressLetsOnlyDigitsMinusAndBackspaceThrough(key As String, unsigned As Boolean, accepted As Boolean)
        Dim e As New KeyPressEventArgs(key(0))
        Assert.Equal(accepted, CommonInputCheck.KeyPressIntValidation(New TextBox(), e, unsigned))
        ' A refused key is marked Handled, so the text box drops it. An accepted key leaves
        ' Handled False.
        Assert.Equal(Not accepted, e.Handled)
    End Sub

    ''' <summary>
    ''' Lower-case hex letters are accepted and rewritten to upper case in KeyChar. A non-hex letter
    ''' is refused but left unchanged in KeyChar.
    ''' </summary>
    <Theory>
    <InlineData("a", True, "A")>
    <InlineData("F", True, "F")>
    <InlineData("9", True, "9")>
    <InlineData("g", False, "g")>
    Public Sub HexKeyPressUppercasesAndRefusesOtherLetters(key As String, accepted As Boolean, result As String)
        Dim e As New KeyPressEventArgs(key(0))
        Assert.Equal(accepted, CommonInputCheck.KeyPressHexValidation(New TextBox(), e))
        Assert.Equal(result(0), e.KeyChar)
    End Sub

    ''' <summary>
    ''' A single call makes at most one correction and returns True only when the text was already
    ''' acceptable. Empty text becomes "0", "0-" becomes "-", and "007" becomes "7". Out-of-range
    ''' values are clamped to the nearer bound: -5 becomes 0 and 50 becomes 10. A lone "-" is left
    ''' as it is.
    ''' </summary>
    <Theory>
    <InlineData("", Long.MinValue, Long.MaxValue, False, "0")>
    <InlineData("-", Long.MinValue, Long.MaxValue, False, "-")>
    <InlineData("0-", Long.MinValue, Long.MaxValue, False, "-")>
    <InlineData("007", Long.MinValue, Long.MaxValue, False, "7")>
    <InlineData("-5", 0L, 10L, False, "0")>
    <InlineData("50", 0L, 10L, False, "10")>
    <InlineData("-42", -100L, 100L, True, "-42")>
    Public Sub IntegerTextIsCorrectedOnePassAtATime(text As String, min As Long, max As Long, valid As Boolean, result As String)
        Dim tb As New TextBox() With {.Text = text}
        Assert.Equal(valid, CommonInputCheck.TextChangeIntValidation(tb, min, max))
        Assert.Equal(result, tb.Text)
    End Sub

    ''' <summary>
    ''' Trimming comes before cutting and takes a pass of its own: " abcdef " with a limit of 3 only
    ''' loses its spaces on this call. Without trimming, surrounding spaces are accepted as they
    ''' are.
    ''' </summary>
    <Theory>
    <InlineData("  ab  ", -1, True, False, "ab")>
    <InlineData("  ab  ", -1, False, True, "  ab  ")>
    <InlineData(" abcdef ", 3, True, False, "abcdef")>
    <InlineData("abcdef", 3, False, False, "abc")>
    <InlineData("abc", 3, False, True, "abc")>
    Public Sub StringTextIsTrimmedFirstThenCut(text As String, maxLen As Integer, trim As Boolean, valid As Boolean, result As String)
        Dim tb As New TextBox() With {.Text = text}
        ' A negative maxLen in the data means no limit and is passed as an empty UInteger?.
        Assert.Equal(valid, CommonInputCheck.TextChangeStringValidation(tb, If(maxLen < 0, New UInteger?(), CUInt(maxLen)), trim))
        Assert.Equal(result, tb.Text)
    End Sub

    ''' <summary>
    ''' Characters other than digits and upper-case hex letters are removed, so "1g2a" becomes "12".
    ''' Short text is padded with leading zeros up to minLen. Leading zeros are dropped before the
    ''' cut to maxLen, so "0ABCD" becomes "ABC" rather than "0AB".
    ''' </summary>
    <Theory>
    <InlineData("1g2a", -1, -1, False, "12")>
    <InlineData("A", -1, 4, True, "000A")>
    <InlineData("00ABC", 3, -1, False, "ABC")>
    <InlineData("0ABCD", 3, -1, False, "ABC")>
    <InlineData("ABC", 3, -1, True, "ABC")>
    Public Sub HexTextKeepsDigitsPadsAndDropsLeadingZerosFirst(text As String, maxLen As Integer, minLen As Integer, valid As Boolean, result As String)
        Dim tb As New TextBox() With {.Text = text}
        Assert.Equal(valid, CommonInputCheck.TextChangeHexValidation(tb, If(maxLen < 0, New UInteger?(), CUInt(maxLen)), If(minLen < 0, New UInteger?(), CUInt(minLen))))
        Assert.Equal(result, tb.Text)
    End Sub

    ''' <summary>
    ''' Only Control with C, X or V returns True. X alone and Control+A return False and leave
    ''' SuppressKeyPress unset. The cut and paste go through the system clipboard.
    ''' </summary>
    <Fact>
    Public Sub OnlyControlCopyCutAndPasteAreHandled()
        Dim tb As New TextBox() With {.Text = "hello"}
        Assert.False(CommonInputCheck.KeyDownHotKeysHandler(tb, New KeyEventArgs(Keys.X)))
        Dim other As New KeyEventArgs(Keys.Control Or Keys.A)
        Assert.False(CommonInputCheck.KeyDownHotKeysHandler(tb, other))
        Assert.False(other.SuppressKeyPress)
        tb.SelectAll()
        Assert.True(CommonInputCheck.KeyDownHotKeysHandler(tb, New KeyEventArgs(Keys.Control Or Keys.X)))
        Assert.Equal("", tb.Text)
        Assert.True(CommonInputCheck.KeyDownHotKeysHandler(tb, New KeyEventArgs(Keys.Control Or Keys.V)))
        Assert.Equal("hello", tb.Text)
    End Sub
End Class

''' <summary> A grid item recognised by its Id. </summary>
Public Class UtilKeyedRow
    Implements IGenericEqualityComparer
    Public Property Name As String
    Public Property Id As Integer

    ''' <summary>
    ''' The key is the Id alone, so a row keeps its identity when its Name changes or the grid is
    ''' re-sorted.
    ''' </summary>
    Public Function GetHashValue() As Object Implements IGenericEqualityComparer.GetHashValue
        Return Id
    End Function

    Public Function HasHashValue(hashValue As Object) As Boolean Implements IGenericEqualityComparer.Equals
        ' Integer.Equals(Object) is True only for a boxed Integer of the same value, so a Long or
        ' a string holding the same number does not match.
        Return Id.Equals(hashValue)
    End Function
End Class

''' <summary> A plain grid item, recognised by its text. </summary>
Public Class UtilPlainRow
    Public Property Name As String
    Public Property Id As Integer

    ''' <summary>
    ''' Name is the text by which rows without IGenericEqualityComparer are matched, as the
    ''' plain-row tests show.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

''' <summary> A binding list the grid can sort, as a bound DataGridView needs. </summary>
Public Class UtilSortableList(Of T)
    Inherits BindingList(Of T)
    ''' <summary>
    ''' Holds the last sort that was applied. A Nothing sortProperty means the list is unsorted.
    ''' </summary>
    Private sortProperty As PropertyDescriptor, sortDirection As ListSortDirection

    Public Sub New(items As IEnumerable(Of T))
        MyBase.New(items.ToList())
    End Sub

    ''' <summary>
    ''' DataGridView.Sort on a bound grid needs an IBindingList that reports sorting support.
    ''' Without it, the Sort calls in the tests would fail.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportsSortingCore As Boolean = True
    Protected Overrides ReadOnly Property IsSortedCore As Boolean
        Get
            Return sortProperty IsNot Nothing
        End Get
    End Property
    Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
        Get
            Return sortProperty
        End Get
    End Property
    Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
        Get
            Return sortDirection
        End Get
    End Property

    ''' <summary>
    ''' Items is the inner list, so clearing and refilling it raises no events of its own. The final
    ''' Reset event is what makes the grid rebuild its rows in the new order.
    ''' </summary>
    Protected Overrides Sub ApplySortCore(prop As PropertyDescriptor, direction As ListSortDirection)
        sortProperty = prop
        sortDirection = direction
        ' OrderBy is stable, and descending order is that result reversed. For b, d, a, c sorted
        ' by Name descending this gives d, c, b, a. Rows with equal keys also come out in reverse
        ' order.
        Dim sorted = Items.OrderBy(Function(i) prop.GetValue(i)).ToList()
        If direction = ListSortDirection.Descending Then sorted.Reverse()
        Items.Clear()
        sorted.ForEach(AddressOf Items.Add)
        OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
    End Sub
End Class

''' <summary>
''' Each test gets a shown form holding a fresh grid. DataGridViewStatus keeps saved state per grid
''' name, and that state outlives the grid and its form, as the same-name tests show.
''' </summary>
Public Class UtilDataGridViewStatusTests
    Implements IDisposable
    Private ReadOnly form As New Form() With {.Size = New Drawing.Size(300, 200)}
    ''' <summary>
    ''' A Guid in the name keeps one test's saved sort and selection from being seen by another.
    ''' </summary>
    Private ReadOnly grid As New DataGridView() With {.Name = "grid" & Guid.NewGuid().ToString("N"), .Dock = DockStyle.Fill,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AllowUserToAddRows = False}

    ''' <summary>
    ''' Showing the form lets the grid build and lay out its rows, which the selection and scrolling
    ''' checks read.
    ''' </summary>
    Public Sub New()
        Gate.Open()
        form.Controls.Add(grid)
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        form.Dispose()
    End Sub

    ''' <summary>
    ''' keyed chooses rows matched by Id or rows matched by their text. Each Id is the name's
    ''' position, so "b", "d", "a", "c" get Ids 0 to 3. DoEvents lets the grid take in the new
    ''' source before rows are read. The bound list is returned so tests can remove items and have
    ''' the grid follow.
    ''' </summary>
    Private Function Bind(keyed As Boolean, ParamArray names As String()) As IList
        grid.DataSource = If(keyed,
            CType(New UtilSortableList(Of UtilKeyedRow)(names.Select(Function(n, i) New UtilKeyedRow With {.Name = n, .Id = i})), IList),
            New UtilSortableList(Of UtilPlainRow)(names.Select(Function(n, i) New UtilPlainRow With {.Name = n, .Id = i})))
        Application.DoEvents()
        Return grid.DataSource
    End Function

    ''' <summary>
    ''' Clears the selection, then selects each row whose Name cell is one of the names. Names with
    ''' no row are ignored.
    ''' </summary>
    Private Sub SelectNames(ParamArray names As String())
        grid.ClearSelection()
        For Each r As DataGridViewRow In grid.Rows
            If names.Contains(r.Cells("Name").Value) Then r.Selected = True
        Next
    End Sub

    ''' <summary>
    ''' Reads the Name cells in the order the collection gives them. For SelectedRows this need not
    ''' be display order.
    ''' </summary>
    Private Function RowNames(rows As IEnumerable) As String()
        Return rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Name").Value)).ToArray()
    End Function

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub SavesAndRestoresSortColumnAndSelectedRows(keyed As Boolean)
        ' The same sequence is run for both row kinds. Save records Name descending with a and c
        ' selected. After a re-sort by Id and a new selection, Load must bring back both the order
        ' and the selection.
        Bind(keyed, "b", "d", "a", "c")
        grid.Sort(grid.Columns("Name"), ListSortDirection.Descending)
        SelectNames("a", "c")
        Assert.True(DataGridViewStatus.DgvSaveSortSelected(grid))
        grid.Sort(grid.Columns("Id"), ListSortDirection.Ascending)
        SelectNames("b")
        Assert.True(DataGridViewStatus.DgvLoadSortSelected(grid))
        Assert.Same(grid.Columns("Name"), grid.SortedColumn)
        Assert.Equal(SortOrder.Descending, grid.SortOrder)
        Assert.Equal({"d", "c", "b", "a"}, RowNames(grid.Rows))
        ' Selected rows are sorted before the comparison, since SelectedRows order is not display
        ' order.
        Assert.Equal({"a", "c"}, RowNames(grid.SelectedRows).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub AnUnsortedGridOfTheSameNameClearsTheSavedColumn()
        Bind(True, "b", "a")
        grid.Sort(grid.Columns("Name"), ListSortDirection.Ascending)
        Assert.True(DataGridViewStatus.DgvSaveSortColumn(grid))
        ' Saving from an unsorted grid with the same name returns False and also clears the saved
        ' column, so the original grid then has nothing to load.
        Assert.False(DataGridViewStatus.DgvSaveSortColumn(New DataGridView() With {.Name = grid.Name}))
        Assert.False(DataGridViewStatus.DgvLoadSortColumn(grid))
    End Sub

    ''' <summary>
    ''' A saved sort outlives its form. A new grid with the same name and data is sorted Name
    ''' descending to c, b, a. Once the Name column is removed, Load returns False.
    ''' </summary>
    <Fact>
    Public Sub ASortSavedOnAClosedFormIsRestoredOnANewGridOfTheSameName()
        Bind(True, "b", "a", "c")
        grid.Sort(grid.Columns("Name"), ListSortDirection.Descending)
        Assert.True(DataGridViewStatus.DgvSaveSortColumn(grid))
        form.Close()
        Using form2 As New Form()
            Dim grid2 As New DataGridView() With {.Name = grid.Name, .AllowUserToAddRows = False,
                .DataSource = New UtilSortableList(Of UtilKeyedRow)({"b", "a", "c"}.Select(Function(n, i) New UtilKeyedRow With {.Name = n, .Id = i}))}
            form2.Controls.Add(grid2)
            form2.Show()
            Application.DoEvents()
            Assert.True(DataGridViewStatus.DgvLoadSortColumn(grid2))
            Assert.Same(grid2.Columns("Name"), grid2.SortedColumn)
            Assert.Equal({"c", "b", "a"}, RowNames(grid2.Rows))
            grid2.Columns.Remove("Name")
            Assert.False(DataGridViewStatus.DgvLoadSortColumn(grid2))
        End Using
    End Sub

    <Fact>
    Public Sub KeysWithNoRowLeftAreDropped()
        Dim list = Bind(True, "a", "b", "c")
        SelectNames("a", "c")
        ' Keys 0 and 2 are saved. Removing "a" leaves "c" to reselect. The list is then b, c, so
        ' RemoveAt(1) removes "c", no saved key has a row, and Load returns False with nothing
        ' selected.
        Assert.True(DataGridViewStatus.DgvSaveSelectedRows(grid))
        list.RemoveAt(0)
        Assert.True(DataGridViewStatus.DgvLoadSelectedRows(grid))
        Assert.Equal({"c"}, RowNames(grid.SelectedRows))
        list.RemoveAt(1)
        Assert.False(DataGridViewStatus.DgvLoadSelectedRows(grid))
        Assert.Empty(grid.SelectedRows)
    End Sub

    <Fact>
    Public Sub PlainRowsMatchTheirTextIgnoringCaseAndScrollIntoView()
        ' Sixty rows are more than the 200-pixel form shows, so row50 starts out of view.
        Bind(False, Enumerable.Range(0, 60).Select(Function(i) "row" & i).ToArray())
        grid.ClearSelection()
        ' The text match ignores case. The found row is selected and scrolled to the top of the
        ' display.
        Assert.True(DataGridViewStatus.DgvSelectRowByHash(grid, "ROW50"))
        Assert.Equal({"row50"}, RowNames(grid.SelectedRows))
        Assert.Equal(50, grid.FirstDisplayedScrollingRowIndex)
        ' There is no row60, and a Nothing grid returns False instead of throwing.
        Assert.False(DataGridViewStatus.DgvSelectRowByHash(grid, "row60"))
        Assert.False(DataGridViewStatus.DgvSelectRowByHash(Nothing, "row1"))
    End Sub

    ''' <summary>
    ''' With no selection, Save returns False and Load finds nothing. An empty grid name blocks both
    ''' even when a row is selected.
    ''' </summary>
    <Fact>
    Public Sub NothingIsSavedWithoutANameOrASelection()
        Bind(True, "a")
        grid.ClearSelection()
        Assert.False(DataGridViewStatus.DgvSaveSelectedRows(grid))
        Assert.False(DataGridViewStatus.DgvLoadSelectedRows(grid))
        grid.Name = ""
        SelectNames("a")
        Assert.False(DataGridViewStatus.DgvSaveSortSelected(grid))
        Assert.False(DataGridViewStatus.DgvLoadSortSelected(grid))
    End Sub
End Class
