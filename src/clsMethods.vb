' Runs stored procedures on SQL Server through the connection string named ConnectionString and
' returns their results as strings. Most methods build a SqlCommand on a new SqlConnection and
' choose an SMS or Email procedure from EmailOrSms (1 or 0). They send the customer code and
' password, fill a DataSet, rename its first table to VendorList and return the DataSet written as
' XML. When no row comes back they return a fixed text or an empty string instead. The two Update
' methods read an output parameter and return its text or FAILED, and GetReservedDays reads
' through clsDBFunctions.
Imports System
Imports System.Linq
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Text.StringBuilder
Imports System.Configuration

''' <summary>
''' Every member is Shared, so all callers share the class-level fields and no instance holds state.
''' </summary>
Public Class clsMethods


    ''' <summary>
    ''' Read once, when the class is first used. If the config has no entry with this name,
    ''' ConnectionStrings returns Nothing and reading ConnectionString throws, which then appears as
    ''' a TypeInitializationException on any use of the class.
    ''' </summary>
    Public Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString
    ''' <summary>
    ''' Not used by the methods below: each opens its own connection from _connStr, because requests
    ''' that come at the same time must not share one.
    ''' </summary>
    Public Shared connection As New SqlConnection(_connStr)


    ''' <summary>
    ''' Returns the combined weekly reservations for one customer as XML. EmailOrSms 1 runs the SMS
    ''' procedure and 0 the Email one; any other value leaves CommandText empty, so Fill throws and
    ''' the caller gets an Exception. With rows, the result is a NewDataSet root holding one
    ''' VendorList element per row; with none, it is the text NO RESERVATION.
    ''' </summary>
    Public Shared Function GetReservedBoothsCWeekly(ByVal TransDate As Date, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Dim Cm As New SqlCommand
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)

        Dim StrXml As String = ""

        Try

            ' Opened here and closed in Finally whether Fill succeeds or fails; Close on a
            ' connection whose Open threw does nothing.
            connection.Open()
            Cm.Connection = connection
            If EmailOrSms = 1 Then
                Cm.CommandText = "BTTEXT_getCombinedWeeklyReservationSMS"
            ElseIf EmailOrSms = 0 Then
                Cm.CommandText = "BTTEXT_getCombinedWeeklyReservationEMail"
            End If

            Cm.CommandType = CommandType.StoredProcedure
            ' In seconds: a procedure still running after 150 s makes Fill throw a timeout
            ' SqlException, which the Catch below rethrows as a plain Exception.
            Cm.CommandTimeout = 150
            ' Only the date is kept: a value with a time of 14:30 goes on at midnight.
            Cm.Parameters.AddWithValue("@ParamCWPeriod", TransDate.Date)
            Cm.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            Cm.Parameters.AddWithValue("@ParamCustomerPassword", StrCustPWD)
            DA.SelectCommand = Cm
            ' Fill must get at least one result set from the procedure: with none, DS has no
            ' tables and Tables(0) below throws.
            DA.Fill(DS)
            Cm.Parameters.Clear()

            If DS.Tables(0).Rows.Count > 0 Then

                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    ' The table name becomes the element each row is written under. WriteXml still
                    ' writes every table Fill produced, and any further tables keep their default
                    ' names Table1, Table2 and so on.
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    StrXml = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            ' Only the message survives: callers see System.Exception rather than SqlException,
            ' and the original stack trace is not kept.
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        ' StrXml is still empty when the first table had no rows. Callers must compare against
        ' this text before parsing the result as XML.
        If StrXml.Trim = "" Then
            StrXml = "NO RESERVATION"
        End If

        Return StrXml

    End Function
    ''' <summary>
    ''' Same flow as GetReservedBoothsCWeekly with the combined monthly procedures. The period
    ''' arrives as a String and goes to the procedure exactly as given; no parsing or culture
    ''' handling happens here.
    ''' </summary>
    Public Shared Function GetReservedBoothsCMonthly(ByVal TransDate As String, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Dim Cm As New SqlCommand
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)

        Dim StrXml As String = ""

        Try

            connection.Open()
            Cm.Connection = connection
            If EmailOrSms = 1 Then
                Cm.CommandText = "BTTEXT_getCombinedMonthlyReservationSMS"
            ElseIf EmailOrSms = 0 Then
                Cm.CommandText = "BTTEXT_getCombinedMonthlyReservationEmail"
            End If

            Cm.CommandType = CommandType.StoredProcedure
            Cm.CommandTimeout = 150
            ' AddWithValue types the parameter from the .NET value, so this String is sent as
            ' nvarchar.
            Cm.Parameters.AddWithValue("@ParamCMPeriod", TransDate)
            Cm.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            Cm.Parameters.AddWithValue("@ParamCustomerPassword", StrCustPWD)
            DA.SelectCommand = Cm
            DA.Fill(DS)
            Cm.Parameters.Clear()

            If DS.Tables(0).Rows.Count > 0 Then

                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    StrXml = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        If StrXml.Trim = "" Then
            StrXml = "NO RESERVATION"
        End If

        Return StrXml

    End Function
    Public Shared Function GetReservedBoothsMonthly(ByVal TransDate As String, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Dim Cm As New SqlCommand
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)

        Dim StrXml As String = ""

        Try

            connection.Open()
            Cm.Connection = connection
            If EmailOrSms = 1 Then
                Cm.CommandText = "BTTEXT_getMontlyReservationSMS"
            ElseIf EmailOrSms = 0 Then
                Cm.CommandText = "BTTEXT_getMontlyReservationEmail"
            End If

            Cm.CommandType = CommandType.StoredProcedure
            Cm.CommandTimeout = 150
            Cm.Parameters.AddWithValue("@ParamMonthlyPeriod", TransDate)
            Cm.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            Cm.Parameters.AddWithValue("@ParamCustomerPassword", StrCustPWD)
            DA.SelectCommand = Cm
            DA.Fill(DS)
            Cm.Parameters.Clear()

            If DS.Tables(0).Rows.Count > 0 Then

                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    StrXml = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        If StrXml.Trim = "" Then
            StrXml = "NO RESERVATION"
        End If

        Return StrXml

    End Function
    ''' <summary>
    ''' Non-combined counterpart of GetReservedBoothsCWeekly, with the same sentinel and error
    ''' handling; only the way the date is sent differs.
    ''' </summary>
    Public Shared Function GetReservedBoothsWeekly(ByVal TransDate As Date, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Dim Cm As New SqlCommand
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)

        Dim StrXml As String = ""

        Try

            connection.Open()
            Cm.Connection = connection
            If EmailOrSms = 1 Then
                Cm.CommandText = "BTTEXT_getWeeklyReservationSMS"
            ElseIf EmailOrSms = 0 Then
                Cm.CommandText = "BTTEXT_getWeeklyReservationEmail"
            End If

            Cm.CommandType = CommandType.StoredProcedure
            Cm.CommandTimeout = 150
            ' The Date is turned into text month first (the invariant culture), whatever the server's
            ' culture. Unlike the combined weekly method, any time of day stays in the string.
            Cm.Parameters.AddWithValue("@ParamWPeriod", TransDate.ToString(Globalization.CultureInfo.InvariantCulture))
            Cm.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            Cm.Parameters.AddWithValue("@ParamCustomerPassword", StrCustPWD)
            DA.SelectCommand = Cm
            DA.Fill(DS)
            Cm.Parameters.Clear()

            If DS.Tables(0).Rows.Count > 0 Then

                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    StrXml = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        If StrXml.Trim = "" Then
            StrXml = "NO RESERVATION"
        End If

        Return StrXml

    End Function
    Public Shared Function GetVendorOutStandingDues(ByVal IsActive As Integer, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Dim Cm As New SqlCommand
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)

        Dim StrXml As String = ""

        Try
            connection.Open()
            Cm.Connection = connection
            If EmailOrSms = 1 Then
                Cm.CommandText = "BTTEXT_getVendorOutstandingDueSMS"
            ElseIf EmailOrSms = 0 Then
                Cm.CommandText = "BTTEXT_getVendorOutstandingDueEmail"
            End If
            Cm.CommandType = CommandType.StoredProcedure
            Cm.CommandTimeout = 150
            Cm.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            Cm.Parameters.AddWithValue("@ParamCustomerPassword", StrCustPWD)
            Cm.Parameters.AddWithValue("@ParamIsActiveVendor", IsActive)
            DA.SelectCommand = Cm
            DA.Fill(DS)
            Cm.Parameters.Clear()

            If DS.Tables(0).Rows.Count > 0 Then

                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    StrXml = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        If StrXml.Trim = "" Then
            StrXml = "NO Outstanding dues"
        End If

        Return StrXml

    End Function
    ''' <summary>
    ''' Same read pattern with the customized vendor-info procedures; it returns NO VENDORS when the
    ''' first table is empty.
    ''' </summary>
    Public Shared Function GetVendorInfoForCustomized(ByVal IsActive As Integer, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String

        Dim Cm As New SqlCommand
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)

        Dim StrXml As String = ""

        Try
            connection.Open()
            Cm.Connection = connection
            If EmailOrSms = 1 Then
                Cm.CommandText = "BTTEXT_getVendorInfoForCustomized_SMS"
            ElseIf EmailOrSms = 0 Then
                Cm.CommandText = "BTTEXT_getVendorInfoForCustomized_Email"
            End If
            Cm.CommandType = CommandType.StoredProcedure
            ' Zero removes the time limit, so Fill and the calling request wait as long as the
            ' procedure runs.
            Cm.CommandTimeout = 0
            Cm.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            Cm.Parameters.AddWithValue("@ParamCustomerPassword", StrCustPWD)
            Cm.Parameters.AddWithValue("@ParamIsActiveVendor", IsActive)
            DA.SelectCommand = Cm
            DA.Fill(DS)
            Cm.Parameters.Clear()

            If DS.Tables(0).Rows.Count > 0 Then
                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    StrXml = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        If StrXml.Trim = "" Then
            StrXml = "NO VENDORS"
        End If

        Return StrXml

    End Function
    ''' <summary>
    ''' Returns the first column of the first row that clsDBFunctions fills for the query below, or
    ''' 0 when no row comes back. The value passes through a Long before being returned as Double: a
    ''' stored 4 comes back as 4.0, and a fractional value is rounded to a whole number. A NULL
    ''' column cannot convert to Long, so it throws, and the Catch rethrows that as a plain
    ''' Exception.
    ''' </summary>
    Public Shared Function GetReservedDays() As Double
        Dim objDBFunc As New clsDBFunctions
        Dim sSQL As New StringBuilder
        Dim sCm As New SqlCommand
        Dim DS As New DataSet
        Dim retVal As Long = 0
        Try
            sSQL.Append("select spm_num_MaxReservedWeeks from Sysparms")
            objDBFunc.SQLQuery = sSQL.ToString
            sCm.CommandText = sSQL.ToString
            objDBFunc.GetDataSet(DS, sCm)
            If DS.Tables(0).Rows.Count > 0 Then
                retVal = DS.Tables(0).Rows(0)(0)
            Else
                retVal = 0
            End If

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
        Return retVal

    End Function
    Public Shared Function UpdateBTVendorNotes(ByVal StrxmlNotes As String, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String
        Dim RetValue As String = "FAILED"
        If StrxmlNotes IsNot Nothing Then
            Dim cmd As New SqlCommand()
            Dim connection As New SqlConnection(_connStr)
            Try
                cmd.Connection = connection

                cmd.CommandText = "BTTEXT_Insert_BtVendorNotes"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 150
                cmd.Parameters.AddWithValue("@xmlVendorSMSData", StrxmlNotes)
                cmd.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
                cmd.Parameters.AddWithValue("@ParamCustomerPassword", StrCustPWD)
                ' Added with an explicit type and size because an output parameter has no value
                ' for AddWithValue to infer them from.
                cmd.Parameters.Add("@retValue", SqlDbType.NVarChar, 20)
                cmd.Parameters("@retValue").Direction = ParameterDirection.Output
                connection.Open()
                cmd.ExecuteNonQuery()
                ' Read only after ExecuteNonQuery returns. If the procedure leaves it NULL, the
                ' value is DBNull, whose ToString gives an empty string rather than FAILED.
                RetValue = cmd.Parameters("@retValue").Value.ToString()
                connection.Close()
            Catch ex As Exception
                RetValue = "FAILED"
                ' There is no Finally, so Close is called on both the success and the failure
                ' path.
                connection.Close()
            End Try
        End If
        Return RetValue

    End Function
    ''' <summary>
    ''' StrVendorID must hold a whole number. Integer.Parse runs inside the Try, so "42" is sent as
    ''' 42, while "42a", an empty string or Nothing throws there. The method then returns FAILED
    ''' before the connection is ever opened.
    ''' </summary>
    Public Shared Function UpdateBTVendorSMSOptOut(ByVal StrVendorID As String, ByVal StrCustCode As String, ByVal StrCustPWD As String) As String
        Dim RetValue As String = "FAILED"

        Dim cmd As New SqlCommand()
        Dim connection As New SqlConnection(_connStr)
        Try
            cmd.Connection = connection

            cmd.CommandText = "BTTEXT_update_BtVendorSmsOptOut"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 150
            cmd.Parameters.AddWithValue("@StrVedorID", Integer.Parse(StrVendorID))
            cmd.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            cmd.Parameters.AddWithValue("@ParamCustomerPassword", StrCustPWD)
            cmd.Parameters.Add("@retValue", SqlDbType.NVarChar, 20)
            cmd.Parameters("@retValue").Direction = ParameterDirection.Output
            connection.Open()
            cmd.ExecuteNonQuery()
            RetValue = cmd.Parameters("@retValue").Value.ToString()
            connection.Close()
        Catch ex As Exception
            RetValue = "FAILED"
            connection.Close()
        End Try
        Return RetValue

    End Function
    ''' <summary>
    ''' Returns the rows of BTTEXT_getNumberedVendors as XML, sending no customer code or password.
    ''' When no row comes back it returns an empty string, not a sentinel text.
    ''' </summary>
    Public Shared Function GetAllNumberedVendors() As String
        Dim xmlVendorData As String = ""


        Dim cmd As New SqlCommand()
        Dim DS As New DataSet()
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)
        Try
            cmd.Connection = connection

            cmd.CommandText = "BTTEXT_getNumberedVendors"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 150
            DA.SelectCommand = cmd
            ' The connection is never opened explicitly here. Fill opens a closed connection
            ' itself and closes it again afterwards, so the Close in Finally has nothing left to
            ' do after a successful fill.
            DA.Fill(DS)
            cmd.Parameters.Clear()
            If DS.Tables(0).Rows.Count > 0 Then

                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    xmlVendorData = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try
        Return xmlVendorData

    End Function
    ''' <summary>
    ''' Like GetVendorInfoForCustomized, but it also sends FromDate and ToDate as text, unparsed,
    ''' and RentalType as an int. EmailOrSms 1 runs the NewSMS procedure, while 0 runs the same
    ''' Email procedure as GetVendorInfoForCustomized, now with these three extra parameters. There
    ''' is no time limit.
    ''' </summary>
    Public Shared Function GetVendorInfoForCustomizedLatest(ByVal IsActive As Integer, ByVal EmailOrSms As Integer, ByVal StrCustCode As String, ByVal StrCustPWD As String, ByVal FromDate As String, ByVal ToDate As String, ByVal RentalType As Integer) As String

        Dim Cm As New SqlCommand
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)

        Dim StrXml As String = ""

        Try
            connection.Open()
            Cm.Connection = connection
            If EmailOrSms = 1 Then
                Cm.CommandText = "BTTEXT_getVendorInfoForCustomized_NewSMS"
            ElseIf EmailOrSms = 0 Then
                Cm.CommandText = "BTTEXT_getVendorInfoForCustomized_Email"
            End If
            Cm.CommandType = CommandType.StoredProcedure
            Cm.CommandTimeout = 0
            Cm.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            Cm.Parameters.AddWithValue("@ParamCustomerPassword", StrCustPWD)
            Cm.Parameters.AddWithValue("@ParamFromDate", FromDate)
            Cm.Parameters.AddWithValue("@ParamToDate", ToDate)
            Cm.Parameters.AddWithValue("@ParamRentalType", RentalType)
            Cm.Parameters.AddWithValue("@ParamIsActiveVendor", IsActive)
            DA.SelectCommand = Cm
            DA.Fill(DS)
            Cm.Parameters.Clear()

            If DS.Tables(0).Rows.Count > 0 Then
                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    StrXml = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        If StrXml.Trim = "" Then
            StrXml = "NO VENDORS"
        End If

        Return StrXml

    End Function
    Public Shared Function GetSearchedVendor(ByVal StrCustCode As String, ByVal StrCustPWD As String, ByVal SearchdropValue As Integer, ByVal SearchKeyValue As String) As String
        Dim SearchedxmlVendorData As String = ""


        Dim cmd As New SqlCommand()
        Dim DS As New DataSet()
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)
        Try
            cmd.Connection = connection

            cmd.CommandText = "BTTxt_GetSearchKeyVendors"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 150
            cmd.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            cmd.Parameters.AddWithValue("@paramCustomerPwd", StrCustPWD)
            cmd.Parameters.AddWithValue("@ParamSearchdropValue", SearchdropValue)
            cmd.Parameters.AddWithValue("@ParamSearchKeyValue", SearchKeyValue)
            DA.SelectCommand = cmd
            DA.Fill(DS)
            cmd.Parameters.Clear()

            If DS.Tables(0).Rows.Count > 0 Then

                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    SearchedxmlVendorData = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try
        Return SearchedxmlVendorData

    End Function
    ''' <summary>
    ''' Looks up vendor data by the cell number in FromNum, sent as text unchanged. It has no
    ''' Email/SMS choice and no time limit, and it returns NO VENDORS when the first table is empty.
    ''' </summary>
    Public Shared Function GetVendorInfoForReceivedSMS(ByVal StrCustCode As String, ByVal StrCustPWD As String, ByVal FromNum As String) As String

        Dim Cm As New SqlCommand
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim connection As New SqlConnection(_connStr)

        Dim StrXml As String = ""

        Try
            connection.Open()
            Cm.Connection = connection
            Cm.CommandText = "BTTEXT_getVendorInfoForInsertRcvSMS"
            Cm.CommandType = CommandType.StoredProcedure
            Cm.CommandTimeout = 0
            Cm.Parameters.AddWithValue("@ParamCustomerCode", StrCustCode)
            Cm.Parameters.AddWithValue("@paramCustomerPwd", StrCustPWD)
            Cm.Parameters.AddWithValue("@ParamVendorCellNum", FromNum)
            DA.SelectCommand = Cm
            DA.Fill(DS)
            Cm.Parameters.Clear()

            If DS.Tables(0).Rows.Count > 0 Then
                Dim SB As New StringBuilder()
                Using SW As New StringWriter(SB)
                    DS.Tables(0).TableName = "VendorList"
                    DS.WriteXml(SW)
                    StrXml = SB.ToString()
                End Using
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        If StrXml.Trim = "" Then
            StrXml = "NO VENDORS"
        End If

        Return StrXml
    End Function


End Class
