' Exposes an ASMX SOAP endpoint for booth-reservation, vendor-info, vendor-note and SMS opt-out
' operations. Each web method passes its arguments unchanged, in the same order, to the shared
' clsMethods method of the same name and returns that method's string as the response. The class
' keeps no state, so calls can arrive in any order. Every method carries the customer code and
' password through untouched.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System
Imports BTTextMessengerWebService.clsMethods

''' <summary>
''' Basic Profile 1.1 conformance makes ASMX reject overloaded web method names, so each operation
''' needs a distinct name. ToolboxItem(False) keeps the class out of the designer toolbox.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class WebService1
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' The period is typed as a DateTime, so ASMX turns the SOAP value into a date before this body
    ''' runs. A malformed date therefore fails before clsMethods is called.
    ''' </summary>
    <WebMethod()>
    Public Function GetReservedBoothsCWeekly(ByVal CWdatePeriod As DateTime, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Return clsMethods.GetReservedBoothsCWeekly(CWdatePeriod, EmailOrSms, StrCustCode, StrCustPWD)

    End Function

    ''' <summary>
    ''' Unlike the weekly variants, the period is typed as a String and is passed on as text with no
    ''' conversion here.
    ''' </summary>
    <WebMethod()>
    Public Function GetReservedBoothsCMonthly(ByVal CWdatePeriod As String, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Return clsMethods.GetReservedBoothsCMonthly(CWdatePeriod, EmailOrSms, StrCustCode, StrCustPWD)

    End Function

    <WebMethod()>
    Public Function GetReservedBoothsMonthly(ByVal CMdatePeriod As String, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Return clsMethods.GetReservedBoothsMonthly(CMdatePeriod, EmailOrSms, StrCustCode, StrCustPWD)

    End Function

    <WebMethod()>
    Public Function GetReservedBoothsWeekly(ByVal WdatePeriod As DateTime, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Return clsMethods.GetReservedBoothsWeekly(WdatePeriod, EmailOrSms, StrCustCode, StrCustPWD)

    End Function

    <WebMethod()>
    Public Function GetVendorOutStandingDues(ByVal IsActive As Integer, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Return clsMethods.GetVendorOutStandingDues(IsActive, EmailOrSms, StrCustCode, StrCustPWD)

    End Function

    <WebMethod()>
    Public Function GetVendorInfoForCustomized(ByVal IsActive As Integer, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Return clsMethods.GetVendorInfoForCustomized(IsActive, EmailOrSms, StrCustCode, StrCustPWD)

    End Function

    ''' <summary>
    ''' Takes three more inputs than GetVendorInfoForCustomized. The from and to dates travel as
    ''' strings, and RentalType as an integer.
    ''' </summary>
    <WebMethod()>
    Public Function GetVendorInfoForCustomizedLatest(ByVal IsActive As Integer, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String, ByVal FromDate As String, ByVal ToDate As String, ByVal RentalType As Integer) As String

        Return clsMethods.GetVendorInfoForCustomizedLatest(IsActive, EmailOrSms, StrCustCode, StrCustPWD, FromDate, ToDate, RentalType)

    End Function

    <WebMethod()>
    Public Function UpdateBTVendorNotes(ByVal StrxmlNotes As String, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Return clsMethods.UpdateBTVendorNotes(StrxmlNotes, StrCustCode, StrCustPWD)

    End Function

    ''' <summary>
    ''' The called member differs only in letter case. Visual Basic names are case-insensitive, so
    ''' this binds to the same clsMethods method.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateBtVendorSMSOptOut(ByVal StrVendorID As String, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Return clsMethods.UpdateBTVendorSMSOptOut(StrVendorID, StrCustCode, StrCustPWD)

    End Function

    ''' <summary>
    ''' Here the credentials come first, ahead of the search selector and key, matching the called
    ''' method's parameter order.
    ''' </summary>
    <WebMethod()>
    Public Function GetSearchedVendor(ByVal StrCustCode As String, ByVal StrCustPWD As String, ByVal SearchdropValue As Integer, ByVal SearchKeyValue As String) As String

        Return clsMethods.GetSearchedVendor(StrCustCode, StrCustPWD, SearchdropValue, SearchKeyValue)

    End Function

    <WebMethod()>
    Public Function GetVendorInfoForReceivedSMS(ByVal StrCustCode As String, ByVal StrCustPWD As String, ByVal FromNum As String) As String

        Return clsMethods.GetVendorInfoForReceivedSMS(StrCustCode, StrCustPWD, FromNum)

    End Function

End Class
