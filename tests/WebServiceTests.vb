Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Threading
Imports System.Xml.Linq
Imports Xunit

''' <summary>One customer with five vendors and their reservations, made once for the web method tests.</summary>
Public Class VendorRows
    ''' <summary>
    ''' The random suffix gives each run its own customer code, so rows left by earlier runs never
    ''' match this customer.
    ''' </summary>
    Public ReadOnly Code As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
    ''' <summary>
    ''' Maps each vendor name to the id generated when that vendor was inserted.
    ''' </summary>
    Public ReadOnly Ids As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Through IClassFixture, xUnit builds this once, and all facts of WebServiceTests share the
    ''' same rows.
    ''' </summary>
    Public Sub New()
        Dim Customer As Integer = Insert("INSERT INTO Customers (cus_str_Code, cus_str_Password) VALUES ('" & Code & "', 'pw')")
        ' Name, cell number, e-mail, opted out, active, amount due.
        For Each Vendor As String In {"'Alpha', '555-0001', 'alpha@x.test', 0, 1, 12.50", "'Bravo', '555-0002', 'bravo@x.test', 1, 1, 0",
                                      "'Charlie', '555-0003', NULL, 0, 0, 5", "'Delta', '555-0004', NULL, 0, 0, 0", "'Echo', NULL, 'echo@x.test', 0, 1, 0"}
            ' Splitting on the apostrophe gives the vendor name at index 1, which becomes the key
            ' for the new id.
            Ids(Vendor.Split("'"c)(1)) = Insert("INSERT INTO Vendors (cus_num_Id, ven_str_Name, ven_str_CellNum, ven_str_Email, ven_bit_SmsOptOut, ven_bit_IsActive, ven_num_AmountDue) VALUES (" &
                                                Customer & ", " & Vendor & ")")
        Next
        ' Vendor, booth, date, rental type (1 weekly, 2 monthly).
        For Each Booking As String() In {New String() {"Alpha", "B2", "2026-03-04", "1"}, New String() {"Alpha", "B1", "2026-03-02", "1"},
                                         New String() {"Alpha", "B9", "2026-03-09", "1"}, New String() {"Bravo", "B3", "2026-03-03", "1"},
                                         New String() {"Charlie", "B4", "2026-03-05", "1"}, New String() {"Echo", "B5", "2026-03-08", "1"},
                                         New String() {"Alpha", "M1", "2026-04-01", "2"}, New String() {"Alpha", "M2", "2026-04-30", "2"},
                                         New String() {"Bravo", "M3", "2026-04-10", "2"}, New String() {"Echo", "M4", "2026-05-01", "2"}}
            ' Each booking looks up its vendor's id, so the vendors must be inserted first.
            ' Alpha's weekly bookings are inserted out of order (B2 before B1), and B9 falls in a
            ' later week, which the booth lists below depend on.
            Insert("INSERT INTO BoothReservations (ven_num_Id, res_str_Booth, res_dtm_Date, res_num_RentalType) VALUES (" &
                   Ids(Booking(0)) & ", '" & Booking(1) & "', '" & Booking(2) & "', " & Booking(3) & ")")
        Next
    End Sub

    Public Shared Function Insert(ByVal Sql As String) As Integer
        ' LAST_INSERT_ID is appended to the same command, so ExecuteScalar returns the new key
        ' from the insert it just ran.
        Return CInt(New clsDBFunctions().ExecuteScalar(Sql & "; SELECT LAST_INSERT_ID()"))
    End Function
End Class

''' <summary>The eleven web methods, called with SOAP through nginx and fastcgi-mono-server4, one at a time.</summary>
Public Class WebServiceTests
    Implements IClassFixture(Of VendorRows)
    Private Const Url As String = "http://127.0.0.1:8080/WebService1.asmx"
    ''' <summary>
    ''' The shared fixture, which supplies the customer code and the vendor ids.
    ''' </summary>
    Private ReadOnly Data As VendorRows

    Public Sub New(ByVal Rows As VendorRows)
        Data = Rows
    End Sub

    ''' <summary>Calls an operation with name/value pairs; a SOAP fault is thrown as an exception with its text.</summary>
    Private Shared Function Soap(ByVal Operation As String, ParamArray NamesAndValues As String()) As String
        Dim Body As String = ""
        ' Arguments come in pairs: an element name at the even index and its value at the next
        ' index. SecurityElement.Escape keeps &, < and > in values, such as the notes XML, from
        ' breaking the body.
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            Body &= "<" & NamesAndValues(i) & ">" & SecurityElement.Escape(NamesAndValues(i + 1)) & "</" & NamesAndValues(i) & ">"
        Next
        Using Client As New WebClient
            Client.Headers("Content-Type") = "text/xml; charset=utf-8"
            ' The service routes SOAP 1.1 calls by this header, and the name must match the
            ' operation element in the body.
            Client.Headers("SOAPAction") = """http://tempuri.org/" & Operation & """"
            Try
                Dim Reply As String = Client.UploadString(Url, "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><" &
                    Operation & " xmlns=""http://tempuri.org/"">" & Body & "</" & Operation & "></soap:Body></soap:Envelope>")
                ' The answer is the text of the element named Operation + "Result". XML results
                ' therefore arrive as a string that Rows parses again, and Single throws if that
                ' element is missing.
                Return XDocument.Parse(Reply).Descendants(XName.Get(Operation & "Result", "http://tempuri.org/")).Single().Value
            Catch ex As WebException When ex.Response IsNot Nothing
                Dim Fault As String = New StreamReader(ex.Response.GetResponseStream()).ReadToEnd()
                Throw New InvalidOperationException(XDocument.Parse(Fault).Descendants("faultstring").Single().Value)
            End Try
        End Using
    End Function

    ''' <summary>One text per VendorList row: the named columns joined with "|".</summary>
    Private Shared Function Rows(ByVal Xml As String, ParamArray Columns As String()) As String()
        ' Each VendorList element is one row. A missing column becomes an empty field in the
        ' joined text.
        Return XDocument.Parse(Xml).Root.Elements("VendorList").Select(Function(Row) String.Join("|", Columns.Select(Function(c) CStr(Row.Element(c))))).ToArray()
    End Function

    ''' <summary>Runs a call in process, in a culture that writes the day before the month.</summary>
    Private Shared Function DayFirst(ByVal Work As Func(Of String)) As String
        ' The culture is saved and then restored in Finally, so later tests on this thread never
        ' run in en-GB, even if Work throws.
        Dim Culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Try
            Return Work()
        Finally
            Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Function

    Private Function Call4(ByVal Operation As String, ByVal FirstName As String, ByVal First As String, ByVal EmailOrSms As Integer, Optional ByVal Password As String = "pw") As String
        ' Every call built this way sends four parameters: the named date or flag, EmailOrSms, and
        ' the customer credentials, with the fixture's password unless another is given.
        Return Soap(Operation, FirstName, First, "EmailOrSms", CStr(EmailOrSms), "StrCustCode", Data.Code, "StrCustPWD", Password)
    End Function

    <Fact>
    Public Sub CombinedWeeklyGivesEachVendorsBoothsOfTheWeek()
        ' With EmailOrSms 1, only vendors with a cell number who have not opted out are kept:
        ' Alpha and the inactive Charlie. With 0, vendors with an e-mail are kept. Booths are
        ' joined with ", " in date order, and B9 lies outside the week.
        Assert.Equal({"Alpha|B1, B2", "Charlie|B4"}, Rows(Call4("GetReservedBoothsCWeekly", "CWdatePeriod", "2026-03-02T00:00:00", 1), "VendorName", "Booths"))
        Assert.Equal({"Alpha|alpha@x.test|B1, B2", "Bravo|bravo@x.test|B3", "Echo|echo@x.test|B5"},
                     Rows(Call4("GetReservedBoothsCWeekly", "CWdatePeriod", "2026-03-02T00:00:00", 0), "VendorName", "Email", "Booths"))
        ' A wrong password gives a plain message, not a fault.
        Assert.Equal("NO RESERVATION", Call4("GetReservedBoothsCWeekly", "CWdatePeriod", "2026-03-02T00:00:00", 1, "wrong"))
        ' VB date literals are always month first, so the in-process call must give the same rows
        ' as the SOAP call while the culture writes the day first.
        Assert.Equal({"Alpha|B1, B2", "Charlie|B4"}, Rows(DayFirst(Function() clsMethods.GetReservedBoothsCWeekly(#3/2/2026#, 1, Data.Code, "pw")), "VendorName", "Booths"))
        ' EmailOrSms 2 is neither mode. The service answers with a fault whose text mentions
        ' CommandText.
        Assert.Contains("CommandText", Assert.Throws(Of InvalidOperationException)(Function() Call4("GetReservedBoothsCWeekly", "CWdatePeriod", "2026-03-02T00:00:00", 2)).Message)
    End Sub

    <Fact>
    Public Sub CombinedMonthlyGivesEachVendorsBoothsOfTheMonth()
        ' The date is sent as month/day/year text. Bravo is missing for SMS because it opted out,
        ' and Echo's monthly booking lies in the following month.
        Assert.Equal({"Alpha|M1, M2"}, Rows(Call4("GetReservedBoothsCMonthly", "CWdatePeriod", "04/20/2026", 1), "VendorName", "Booths"))
        Assert.Equal({"Alpha|M1, M2", "Bravo|M3"}, Rows(Call4("GetReservedBoothsCMonthly", "CWdatePeriod", "04/20/2026", 0), "VendorName", "Booths"))
    End Sub

    <Fact>
    Public Sub MonthlyGivesARowPerBooth()
        Assert.Equal({"Alpha|M1", "Alpha|M2", "Bravo|M3"}, Rows(Call4("GetReservedBoothsMonthly", "CMdatePeriod", "04/01/2026", 0), "VendorName", "Booth"))
        ' A month with no bookings gives the plain message instead of rows.
        Assert.Equal("NO RESERVATION", Call4("GetReservedBoothsMonthly", "CMdatePeriod", "06/01/2026", 0))
    End Sub

    <Fact>
    Public Sub WeeklyGivesARowPerBooth()
        ' Unlike the combined call, each booth gets its own row, which also carries the vendor's
        ' cell number.
        Assert.Equal({"Alpha|555-0001|B1", "Alpha|555-0001|B2", "Charlie|555-0003|B4"},
                     Rows(Call4("GetReservedBoothsWeekly", "WdatePeriod", "2026-03-02T00:00:00", 1), "VendorName", "CellNumber", "Booth"))
        Assert.Equal({"Alpha|B1", "Alpha|B2", "Charlie|B4"}, Rows(DayFirst(Function() clsMethods.GetReservedBoothsWeekly(#3/2/2026#, 1, Data.Code, "pw")), "VendorName", "Booth"))
    End Sub

    <Fact>
    Public Sub OutstandingDuesOfActiveOrInactiveVendors()
        ' IsActive picks active or inactive vendors, and only nonzero amounts are listed, with two
        ' decimals. Neither inactive vendor has an e-mail, so the e-mail mode finds nothing.
        Assert.Equal({"Alpha|12.50"}, Rows(Call4("GetVendorOutStandingDues", "IsActive", "1", 1), "VendorName", "AmountDue"))
        Assert.Equal({"Charlie|5.00"}, Rows(Call4("GetVendorOutStandingDues", "IsActive", "0", 1), "VendorName", "AmountDue"))
        Assert.Equal("NO Outstanding dues", Call4("GetVendorOutStandingDues", "IsActive", "0", 0))
    End Sub

    <Fact>
    Public Sub CustomizedListsReachableVendors()
        ' Opting out only affects SMS. Bravo drops out of the SMS list but stays in the e-mail
        ' list, and Echo has no cell number.
        Assert.Equal({"Alpha"}, Rows(Call4("GetVendorInfoForCustomized", "IsActive", "1", 1), "VendorName"))
        Assert.Equal({"Alpha", "Bravo", "Echo"}, Rows(Call4("GetVendorInfoForCustomized", "IsActive", "1", 0), "VendorName"))
        Assert.Equal("NO VENDORS", Call4("GetVendorInfoForCustomized", "IsActive", "1", 0, "wrong"))
    End Sub

    <Fact>
    Public Sub CustomizedLatestKeepsVendorsReservedInTheRange()
        Dim Latest = Function(EmailOrSms As Integer, FromDate As String, ToDate As String, RentalType As Integer) _
            Soap("GetVendorInfoForCustomizedLatest", "IsActive", "1", "EmailOrSms", CStr(EmailOrSms), "StrCustCode", Data.Code, "StrCustPWD", "pw",
                 "FromDate", FromDate, "ToDate", ToDate, "RentalType", CStr(RentalType))
        ' Only active vendors with a booking of the given rental type inside the range are kept.
        ' Charlie is inactive, and Bravo opted out of SMS.
        Assert.Equal({"Alpha"}, Rows(Latest(1, "03/01/2026", "03/31/2026", 1), "VendorName"))
        Assert.Equal({"Alpha", "Bravo"}, Rows(Latest(0, "04/01/2026", "04/30/2026", 2), "VendorName"))
        Assert.Equal("NO VENDORS", Latest(0, "06/01/2026", "06/30/2026", 2))
    End Sub

    <Fact>
    Public Sub NotesAreStoredPerRow()
        ' The notes travel in DataSet form, one VendorList element per vendor. Echo's note carries
        ' escaped characters, which must be stored unescaped.
        Dim Xml As String = "<NewDataSet><VendorList><VendorID>" & Data.Ids("Alpha") & "</VendorID><Notes>Rent due</Notes></VendorList>" &
                            "<VendorList><VendorID>" & Data.Ids("Echo") & "</VendorID><Notes>Quilts &amp; rugs &lt;paid&gt;</Notes></VendorList></NewDataSet>"
        Assert.Equal("SUCCESS", Soap("UpdateBTVendorNotes", "StrxmlNotes", Xml, "StrCustCode", Data.Code, "StrCustPWD", "pw"))
        Assert.Equal("Rent due", New clsDBFunctions().ExecuteScalar("SELECT vnt_str_Note FROM VendorNotes WHERE ven_num_Id = " & Data.Ids("Alpha")))
        Assert.Equal("Quilts & rugs <paid>", New clsDBFunctions().ExecuteScalar("SELECT vnt_str_Note FROM VendorNotes WHERE ven_num_Id = " & Data.Ids("Echo")))
        ' Truncated XML and a wrong password both give FAILED rather than a fault.
        Assert.Equal("FAILED", Soap("UpdateBTVendorNotes", "StrxmlNotes", "<NewDataSet><VendorList>", "StrCustCode", Data.Code, "StrCustPWD", "pw"))
        Assert.Equal("FAILED", Soap("UpdateBTVendorNotes", "StrxmlNotes", Xml, "StrCustCode", Data.Code, "StrCustPWD", "wrong"))
    End Sub

    <Fact>
    Public Sub SmsOptOutMarksTheVendor()
        ' A vendor id that is not a number is refused with FAILED.
        Assert.Equal("FAILED", Soap("UpdateBtVendorSMSOptOut", "StrVendorID", "x1", "StrCustCode", Data.Code, "StrCustPWD", "pw"))
        Assert.Equal("FAILED", Soap("UpdateBtVendorSMSOptOut", "StrVendorID", CStr(Data.Ids("Delta")), "StrCustCode", Data.Code, "StrCustPWD", "wrong"))
        Assert.Equal("SUCCESS", Soap("UpdateBtVendorSMSOptOut", "StrVendorID", CStr(Data.Ids("Delta")), "StrCustCode", Data.Code, "StrCustPWD", "pw"))
        Assert.True(CBool(New clsDBFunctions().ExecuteScalar("SELECT ven_bit_SmsOptOut FROM Vendors WHERE ven_num_Id = " & Data.Ids("Delta"))))
        ' Delta was an inactive vendor with a cell number; once marked as opted out, only Charlie
        ' remains in the inactive SMS list.
        Assert.Equal({"Charlie"}, Rows(Call4("GetVendorInfoForCustomized", "IsActive", "0", 1), "VendorName"))
    End Sub

    <Fact>
    Public Sub SearchMatchesTheChosenField()
        ' SearchdropValue picks the field: 1 is name, 2 is cell number, 3 is e-mail. A key matches
        ' anywhere in the field, as with "lph".
        Dim Search = Function(Field As Integer, Key As String) Soap("GetSearchedVendor", "StrCustCode", Data.Code, "StrCustPWD", "pw", "SearchdropValue", CStr(Field), "SearchKeyValue", Key)
        Assert.Equal({"Alpha"}, Rows(Search(1, "lph"), "VendorName"))
        Assert.Equal({"Charlie"}, Rows(Search(2, "0003"), "VendorName"))
        Assert.Equal({"Echo"}, Rows(Search(3, "echo@"), "VendorName"))
        ' No match gives an empty string rather than a message.
        Assert.Equal("", Search(1, "Zulu"))
    End Sub

    <Fact>
    Public Sub ReceivedSmsFindsTheSender()
        Assert.Equal({"Bravo"}, Rows(Soap("GetVendorInfoForReceivedSMS", "StrCustCode", Data.Code, "StrCustPWD", "pw", "FromNum", "555-0002"), "VendorName"))
        Assert.Equal("NO VENDORS", Soap("GetVendorInfoForReceivedSMS", "StrCustCode", Data.Code, "StrCustPWD", "pw", "FromNum", "555-9999"))
        ' Requests that come at the same time each get their answer.
        Dim Together As String() = Enumerable.Range(0, 8).AsParallel().WithDegreeOfParallelism(8).Select(
            Function(i) Soap("GetVendorInfoForReceivedSMS", "StrCustCode", Data.Code, "StrCustPWD", "pw", "FromNum", "555-0002")).ToArray()
        Assert.All(Together, Sub(Reply) Assert.Equal({"Bravo"}, Rows(Reply, "VendorName")))
    End Sub

    <Fact>
    Public Sub AllNumberedVendorsInProcess()
        ' No customer is passed here, so other runs' vendors may appear, which is why the checks
        ' use Contains. Bravo is listed despite opting out, and Echo is left out because it has no
        ' cell number.
        Dim Numbered As String() = Rows(clsMethods.GetAllNumberedVendors(), "VendorID")
        Assert.Contains(CStr(Data.Ids("Bravo")), Numbered)
        Assert.DoesNotContain(CStr(Data.Ids("Echo")), Numbered)
    End Sub
End Class
