Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Xunit

''' <summary>clsUtility's helpers that need no database.</summary>
Public Class UtilityTests
    ''' <summary>
    ''' xUnit makes a new instance of the test class for each fact, so every fact gets its own
    ''' clsUtility.
    ''' </summary>
    Private ReadOnly Utility As New clsUtility

    <Fact>
    Public Sub EncodingsRoundTrip()
        Dim Password As Byte() = Utility.EncryptPassword("abc")
        Assert.Equal(New Byte() {101, 106, 111}, Password)
        Assert.Equal("abc", Utility.DecryptPassword(Password))
        ' DBNull gives Nothing rather than an error, so a null column can be passed straight in.
        Assert.Null(Utility.DecryptPassword(DBNull.Value))
        Assert.Equal("_", Utility.EncryptString("A"))
        ' EncryptString and DecryptString undo each other; the same holds for the New pair on the
        ' lines below.
        Assert.Equal("Secret", Utility.DecryptString(Utility.EncryptString("Secret")))
        Assert.Equal("aGVsbG8=", Utility.EncryptStringNew("hello"))
        Assert.Equal("hello", Utility.DecryptStringNew("aGVsbG8="))
        ' Each character goes down by 100 plus its position; the padding to nLength is trimmed again.
        Assert.Equal(New String(Chr(2), 3), Utility.Decrypt("ghi", 8))
    End Sub

    <Fact>
    Public Sub SplitsAndJoinsSqlWithWhereAndOrderBy()
        Dim Parts As Object = Nothing
        ' Parts comes back as a five-element array: the select list, the FROM text, the WHERE
        ' text, the ORDER BY text, and the ORDER BY rewritten with the select list's aliases. In
        ' this query a.name DESC becomes nm DESC.
        Assert.True(Utility.GetSQLParts("SELECT a.id, a.name AS nm FROM tbl a WHERE a.id > 1 ORDER BY a.name DESC", Parts))
        Assert.Equal("a.id, a.name AS nm", Parts(0))
        Assert.Equal("tbl a", Parts(1))
        Assert.Equal("a.id > 1", Parts(2))
        Assert.Equal("a.name DESC", Parts(3))
        Assert.Equal("nm DESC", Parts(4))
        ' The extra criteria start with AND. The join drops that leading AND, puts the rest in
        ' front of the existing criteria joined by AND, and leaves a double space where the word
        ' was removed.
        Assert.Equal("SELECT a.id, a.name AS nm FROM tbl a WHERE  x = 1 AND a.id > 1 ORDER BY a.name DESC", Utility.JoinSQLParts(Parts, "AND x = 1"))
    End Sub

    <Fact>
    Public Sub SplitsAndJoinsSqlWithoutWhereOrOrderBy()
        Dim Parts As Object = Nothing
        ' When there is no WHERE or ORDER BY, those parts are empty strings, and joining the parts
        ' rebuilds the original query.
        Utility.GetSQLParts("SELECT * FROM t", Parts)
        Assert.Equal({"*", "t", "", "", ""}, {Parts(0), Parts(1), Parts(2), Parts(3), Parts(4)})
        Assert.Equal("SELECT * FROM t", Utility.JoinSQLParts(Parts))
        ' Only the part asked for is filled.
        Utility.GetSQLParts("SELECT * FROM t WHERE x = 1", Parts, clsUtility.SQLPARTS.enmCriteria)
        Assert.Equal("x = 1", Parts(2))
        Assert.Null(Parts(1))
    End Sub

    <Fact>
    Public Sub PreparesSqlAndScriptText()
        ' Str2SQL turns blank or DBNull into the bare word Null. Any other text is wrapped in
        ' single quotes, with each single quote doubled.
        Assert.Equal("Null", Utility.Str2SQL("  "))
        Assert.Equal("Null", Utility.Str2SQL(DBNull.Value))
        Assert.Equal("'O''Brien'", Utility.Str2SQL("O'Brien"))
        ' ReplaceChars trims the text and escapes backslash, single quote and double quote with a
        ' backslash; CRLF becomes \n.
        Assert.Equal("a\\b\'c\n\""d", Utility.ReplaceChars(" a\b'c" & vbCrLf & """d "))
        Assert.Equal(" x ", Utility.ReplaceSpecialChars(" x ", Nothing, False))
        Assert.Equal("none", Utility.NullToValue(DBNull.Value, "none"))
        Assert.Equal(3, Utility.NullToValue(3))
        Dim Blank As Object = ""
        ' BlankToNull and ZeroToNull change their ByRef argument to DBNull, while a nonzero value
        ' such as 1 is left as it is.
        Utility.BlankToNull(Blank)
        Assert.True(IsDBNull(Blank))
        Dim Zero As Object = 0
        Utility.ZeroToNull(Zero)
        Assert.True(IsDBNull(Zero))
        Dim One As Object = 1
        Utility.ZeroToNull(One)
        Assert.Equal(1, One)
    End Sub

    <Fact>
    Public Sub RightsEncodeAndDecode()
        ' The rights string is read as binary, so "101" is 4 + 1 = 5. DecodeRights writes the
        ' value back as 36 digits padded with leading zeros.
        Assert.Equal(5L, Utility.EncodeRights("101"))
        Assert.Equal(New String("0"c, 33) & "101", Utility.DecodeRights(5))
        Assert.Equal(New String("0"c, 36), Utility.DecodeRights(0))
        Assert.Equal(123456789L, Utility.EncodeRights(Utility.DecodeRights(123456789)))
    End Sub

    ''' <summary>Stands in for the page's Response, recording where it was sent.</summary>
    Public Class RecordingResponse
        ''' <summary>
        ''' Each redirect target is recorded in call order, so one list can check every page helper
        ''' below.
        ''' </summary>
        Public Urls As New List(Of String)
        Public Sub Redirect(ByVal Url As String)
            Urls.Add(Url)
        End Sub
    End Class

    <Fact>
    Public Sub PageHelpersRedirectAndFillLists()
        Dim Response As New RecordingResponse
        Utility.DisplayError(Response)
        Utility.DisplayLogin(Response)
        ' DiaplayNoRights passes its button and tab indexes in the query string. CloseForm, next,
        ' sends both as 0.
        Utility.DiaplayNoRights(Response, 2, 3)
        Utility.CloseForm(Response)
        Utility.Redirect(Response, "Other.aspx")
        Assert.Equal({"../Forms/Error.aspx", "../Forms/UserLogin.aspx", "../Forms/NoRights.aspx?ButIndex=2&TabIndex=3",
                      "../Forms/Product.aspx?ButIndex=0&TabIndex=0", "Other.aspx"}, Response.Urls)
        ' A session holding the OceanSide key is accepted, and an empty session is rejected.
        Assert.True(Utility.IsValidSession(New Hashtable From {{"OceanSide", "x"}}, Response))
        Assert.False(Utility.IsValidSession(New Hashtable, Response))

        Dim Months As New HtmlSelect
        ' The month list has a leading blank item, giving 13 items, with January at index 1 and
        ' value "1".
        Assert.True(Utility.FillHTMLStaticCombo(Months, True, True))
        Assert.Equal(13, Months.Items.Count)
        Assert.Equal("January", Months.Items(1).Text)
        Assert.Equal("1", Months.Items(1).Value)
        Dim Years As New HtmlSelect
        ' With the defaults the year list is filled with no blank item: 521 entries, the last at
        ' index 520.
        Utility.FillHTMLStaticCombo(Years)
        Assert.Equal(521, Years.Items.Count)
        Assert.Equal("2500", Years.Items(520).Text)

        Dim Box As New TextBox
        Box.Text = "abc"
        ' For "abc" this returns 65, the code of uppercase A. For empty text it returns 0.
        Assert.Equal(CShort(65), Utility.txtUpCase(Box))
        Box.Text = ""
        Assert.Equal(CShort(0), Utility.txtUpCase(Box))
        ' An empty DetailsView gives False.
        Assert.False(clsUtility.hideDTLVCommandRow(New DetailsView))
    End Sub
End Class
