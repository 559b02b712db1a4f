Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Xunit

''' <summary>clsDBFunctions' paged reads and price update, and the list fillers, in process against the stand-in.</summary>
Public Class PagingAndListTests

    ''' <summary>
    ''' Shorthand so the table setup below reads as plain statements; the SQL is handed to
    ''' DataAccessTests.Run as it is.
    ''' </summary>
    Private Shared Sub Run(ByVal Sql As String)
        DataAccessTests.Run(Sql)
    End Sub

    ''' <summary>t_page holds ids 1 to 23, with grp = id Mod 4.</summary>
    Private Shared Sub MakePagedTable()
        Run("CREATE TABLE IF NOT EXISTS t_page (id INT PRIMARY KEY, grp INT)")
        ' INSERT IGNORE skips ids that are already there, so running this before every fact still
        ' leaves exactly 23 rows, whatever earlier runs left.
        Run("INSERT IGNORE INTO t_page SELECT seq, seq % 4 FROM seq_1_to_23")
    End Sub

    ''' <summary>
    ''' Reads one column of every row as Integer, in row order, so the assertions compare ordered
    ''' arrays rather than sets.
    ''' </summary>
    Private Shared Function Column(ByVal Table As DataTable, ByVal Name As String) As Integer()
        Return Table.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(Name))).ToArray()
    End Function

    ''' <summary>
    ''' The four navigation flags move in pairs. First and previous follow whether earlier pages
    ''' exist, and next and last follow whether later pages exist.
    ''' </summary>
    Private Shared Sub AssertFlags(ByVal Pager As clsDBFunctions, ByVal Earlier As Boolean, ByVal Later As Boolean)
        Assert.Equal({Earlier, Earlier, Later, Later}, {Pager.IsFirst, Pager.IsPrevious, Pager.IsNext, Pager.IsLast})
    End Sub

    <Fact>
    Public Sub PagesATableThroughTheLookupProcedures()
        MakePagedTable()
        Dim Pager As New clsDBFunctions
        Dim Data As DataSet = Nothing
        ' With 23 rows and 10 rows per page there are three pages of 10, 10 and 3 rows. Page 3
        ' therefore holds ids 21 to 23, and CurPagesize is 3.
        Pager.Pagesize = 10
        Pager.CurrentPage = 3
        ' Data starts as Nothing and is filled by reference. The arguments are the table, the
        ' field list, empty criteria and the sort field.
        Assert.True(Pager.SetLimitedDataset(Data, "t_page", "id, grp", "", "id"))
        Assert.Equal({21, 22, 23}, Column(Data.Tables(0), "id"))
        Assert.Equal({23L, 3L, 3L}, {Pager.TotalRecordsCount, Pager.PageCount, Pager.CurPagesize})
        AssertFlags(Pager, True, False)
        ' A page past the end is pulled back to the last.
        Pager.CurrentPage = 5
        ' Page 5 is beyond PageCount 3, so CurrentPage is set back to 3 and the same three rows
        ' come back.
        Pager.SetLimitedDataset(Data, "t_page", "id", "", "id")
        Assert.Equal({3L, 3L}, {Pager.CurrentPage, CLng(Data.Tables(0).Rows.Count)})
        ' A middle page in descending order, through a reader.
        Dim Reader As SqlDataReader = Nothing
        Pager.CurrentPage = 2
        ' In descending order, page 1 holds 23 down to 14 and page 2 holds 13 down to 4. That is
        ' why the expected list is Range(4, 10) reversed.
        Assert.True(Pager.SetLimitedReader(Reader, "t_page", "id", "", "id DESC"))
        Dim Ids As New List(Of Integer)
        While Reader.Read()
            Ids.Add(Reader.GetInt32(0))
        End While
        ' The reader is closed before the next read so that its connection is released.
        Reader.Close()
        Assert.Equal(Enumerable.Range(4, 10).Reverse(), Ids)
        AssertFlags(Pager, True, True)
        ' The only page of a filtered read.
        Pager.CurrentPage = 1
        ' grp = 1 matches ids 1, 5, 9, 13, 17 and 21. These six rows fit on one page of 10, so all
        ' four flags are false.
        Pager.SetLimitedDataset(Data, "t_page", "id", "grp = 1", "id")
        Assert.Equal({1, 5, 9, 13, 17, 21}, Column(Data.Tables(0), "id"))
        AssertFlags(Pager, False, False)
        ' Distinct values, counted with spr_Distinct_LookupCount.
        Pager.SetLimitedDataset(Data, "t_page", "grp", "", "grp", blDistinct:=True, strDistField:="grp")
        Assert.Equal(4L, Pager.TotalRecordsCount)
        Assert.Equal({0, 1, 2, 3}, Column(Data.Tables(0), "grp"))
        ' The page's connection goes back to the pool.
        Assert.True(DataAccessTests.OnePool("").SetLimitedDataset(Data, "t_page", "id"))
        Assert.True(DataAccessTests.OnePool("SELECT 1").DataExists())
    End Sub

    <Fact>
    Public Sub PagesAQueryWithGetPagedDataset()
        MakePagedTable()
        Dim Pager As New clsDBFunctions
        Dim Data As New DataSet
        Pager.Pagesize = 10
        Pager.CurrentPage = 3
        ' GetPagedDataset takes a whole query instead of its parts and stores the page under the
        ' table name given, here "Page".
        Assert.True(Pager.GetPagedDataset(Data, "SELECT id FROM t_page WHERE id > 0 ORDER BY id", "Page"))
        Assert.Equal({21, 22, 23}, Column(Data.Tables("Page"), "id"))
        AssertFlags(Pager, True, False)
        ' A page past the end falls back to page 1.
        Pager.CurrentPage = 5
        ' Unlike SetLimitedDataset, which moved page 5 back to the last page, this method restarts
        ' at page 1. So ids 1 to 10 come back, earlier flags are false and later flags are true.
        Pager.GetPagedDataset(Data, "SELECT id FROM t_page WHERE id > 0 ORDER BY id", "Page")
        Assert.Equal(Enumerable.Range(1, 10), Column(Data.Tables("Page"), "id"))
        Assert.Equal(1L, Pager.CurrentPage)
        AssertFlags(Pager, False, True)
    End Sub

    <Fact>
    Public Sub LatestPriceBeforeTheDateBecomesCurrent()
        ' The old rows are deleted first because the plain INSERT below would otherwise add a
        ' second set of rows on every run.
        Run("DELETE FROM ItemPrices WHERE itp_num_ItemId IN (901, 902)")
        ' Item 901 has three prices, with only the oldest marked current. Item 902 has one current
        ' price, dated after the cutoff passed below.
        Run("INSERT INTO ItemPrices (itp_num_ItemId, itp_num_Price, itp_dtm_Date, itp_bit_IsCurrent) VALUES " &
            "(901, 10, '2026-01-01', 1), (901, 12, '2026-02-01', 0), (901, 15, '2026-03-01', 0), (902, 7, '2026-05-01', 1)")
        ' After this call the only current row among the two items is the price 12. For item 901
        ' that is the latest price on or before the cutoff, and item 902, whose only price is
        ' later, is left with no current row.
        Call New clsDBFunctions().GetLatestPrice("2026-02-15")
        Dim View As DataView = Nothing
        DataAccessTests.Db("SELECT itp_num_Price FROM ItemPrices WHERE itp_bit_IsCurrent AND itp_num_ItemId IN (901, 902)").GetReadOnlyData(View)
        Assert.Equal({12D}, View.Cast(Of DataRowView).Select(Function(r) CDec(r(0))))
    End Sub

    <Fact>
    Public Sub FillsListsFromAQuery()
        Run("CREATE TABLE IF NOT EXISTS t_list (id INT PRIMARY KEY, name VARCHAR(20))")
        Run("INSERT IGNORE INTO t_list VALUES (1, 'one'), (2, 'two'), (3, 'three')")
        ' Each item is rendered as text=value, so an item's text and value are checked together.
        Dim Texts = Function(Items As ListItemCollection) Items.Cast(Of ListItem).Select(Function(i) i.Text & "=" & i.Value).ToArray()
        Dim List As New DropDownList
        ' The arguments are the query, the text field, the value field, whether to add a blank
        ' item, extra criteria, the order, and the blank item's text. The blank item gets the text
        ' Pick and a single space as its value; id < 3 keeps one and two.
        Assert.True(New clsDBFunctions().FillCombo(List, "SELECT id, name FROM t_list", "name", "id", True, "id < 3", "name", "Pick"))
        Assert.Equal({"Pick= ", "one=1", "two=2"}, Texts(List.Items))
        Assert.True(List.Enabled)
        ' The extra criteria are added to a query that already has a WHERE. The items of the
        ' earlier fill are gone, and with a single row and no blank item the list ends disabled.
        Call New clsDBFunctions().FillCombo(List, "SELECT id, name FROM t_list WHERE id > 0", "name", "id", False, "id = 3")
        Assert.Equal({"three=3"}, Texts(List.Items))
        Assert.False(List.Enabled)
        ' In FillComboBTDB the blank item has empty text and a space as its value. The rows follow
        ' the id DESC order.
        Call New clsDBFunctions().FillComboBTDB(List, "SELECT id, name FROM t_list", "name", "id", True, "", "id DESC")
        Assert.Equal({"= ", "three=3", "two=2", "one=1"}, Texts(List.Items))
        Dim Utility As New clsUtility
        ' In clsUtility's FillCombo the blank item has an empty value with no space, unlike the
        ' clsDBFunctions versions.
        Utility.FillCombo(List, "SELECT id, name FROM t_list", "name", "id", True, "", "id")
        Assert.Equal({"=", "one=1", "two=2", "three=3"}, Texts(List.Items))
        Dim Html As New HtmlSelect
        Utility.FillHTMLCombo(Html, "SELECT id, name FROM t_list", "name", "id", False, "id > 1", "id")
        Assert.Equal({"two=2", "three=3"}, Texts(Html.Items))
        Dim Fields As Collection = Nothing
        ' GetFieldValue returns the named field of the matching row and also fills Fields with
        ' that row's columns, keyed by column name.
        Assert.Equal("two", Utility.GetFieldValue("SELECT id, name FROM t_list", "name", "id = 2", "", Fields))
        Assert.Equal(2, Fields("id"))
        Run("CREATE TABLE IF NOT EXISTS t_incident (inc_num_IncidentId INT PRIMARY KEY)")
        Run("INSERT IGNORE INTO t_incident VALUES (7)")
        ' FillIncidentIdCombo puts a blank item and then a General item with value 0 ahead of the
        ' query's rows.
        Assert.True(Utility.FillIncidentIdCombo(List, "SELECT inc_num_IncidentId FROM t_incident"))
        Assert.Equal({"=", "General=0", "7=7"}, Texts(List.Items))
        ' The fill gave its connection back: App.config's SP_ConnectionString has a pool of one.
        Assert.True(Utility.FillIncidentIdCombo(List, "SELECT inc_num_IncidentId FROM t_incident"))
    End Sub
End Class
