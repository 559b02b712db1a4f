Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' Stateless helpers for SQL text building, parameter setup, list filling, redirects, rights bit
''' strings and string scrambling; most members are instance methods, so callers create a clsUtility
''' to use them, while hideDTLVCommandRow is Shared.
''' </summary>
Public Class clsUtility


    Public Enum SQLPARTS
        enmTableName = 1
        enmFields = 2
        enmCriteria = 3
        enmSort = 5
        enmsortAlias = 7
        ''' <summary>
        ''' The members are distinct values, and enmAll is their product (1*2*3*5*7 = 210);
        ''' GetSQLParts tests each slot by equality, so a value that is neither a single member nor
        ''' enmAll fills no slot.
        ''' </summary>
        enmAll = enmTableName * enmFields * enmCriteria * enmSort * enmsortAlias
    End Enum

    'helper function to add parameter needed for Stored procedures
    Public Function AddParameterToCommand(ByRef cmdCommand As SqlCommand, ByVal strParamName As String, _
                                          ByVal strValue As Object, ByVal enmParameterType As DbType, _
                                          Optional ByVal enmDirection As System.Data.ParameterDirection = ParameterDirection.Input) As Boolean

        ' This name is passed as the error source, so a caller's handler can tell which helper
        ' failed.
        Const strPROCEDURE As String = "AddParameterToCommand"

        On Error GoTo badexit

        Dim parDataParameter As SqlParameter
        ' The parameter is created from the command it is added to, and its name, DbType,
        ' direction and value come straight from the arguments.
        parDataParameter = cmdCommand.CreateParameter

        With parDataParameter
            .ParameterName = strParamName
            .DbType = enmParameterType
            .Direction = enmDirection
            .Value = strValue
        End With

        cmdCommand.Parameters.Add(parDataParameter)
        parDataParameter = Nothing

        Return True

' Err.Raise throws again with the procedure name and a prefixed message, so callers get either
' True or an exception, never False.
badexit:
        parDataParameter = Nothing
        AddParameterToCommand = False
        Err.Raise(Err.Number, strPROCEDURE, "AddParameterToCommand failed. " & vbCrLf & Err.Description)

    End Function

    'helper function to add Datatype to parameter
    Public Function AddParameterToAdapter(ByRef daAdaptor As SqlDataAdapter, ByVal strParamName As String, _
                                          ByVal strValue As Object, ByVal enmParameterType As DbType) As Boolean

        Const strPROCEDURE As String = "AddParameterToAdaptor"
        On Error GoTo badexit

        Dim parDataParameter As SqlParameter

        ' SelectCommand must already be set on the adapter; otherwise CreateParameter fails and
        ' the error is raised again from badexit.
        parDataParameter = daAdaptor.SelectCommand.CreateParameter

        ' Unlike AddParameterToCommand, no direction is set, so the parameter keeps the default
        ' Input direction.
        With parDataParameter
            .ParameterName = strParamName
            .DbType = enmParameterType
            .Value = strValue
        End With

        Call daAdaptor.SelectCommand.Parameters.Add(parDataParameter)
        parDataParameter = Nothing

        Return True

badexit:
        parDataParameter = Nothing
        AddParameterToAdapter = False
        Err.Raise(Err.Number, strPROCEDURE, "AddParameterToAdaptor failed" & vbCrLf & Err.Description)

    End Function

    'helper function to convert null value to a value if desired
    Public Function NullToValue(ByVal vntValue As Object, Optional ByVal vntDefault As Object = "") As Object

        ' Only DBNull is replaced; Nothing and empty strings pass through unchanged, and the
        ' default is an empty string.
        If IsDBNull(vntValue) Then
            NullToValue = vntDefault
        Else
            NullToValue = vntValue
        End If
    End Function

    'helper function to convert null value to a value if desired
    Public Sub BlankToNull(ByRef vntBlank As Object)

        Dim vntValue As String

        ' The value is converted to String first; Nothing compares equal to "" in VB, so Nothing
        ' also becomes DBNull.
        vntValue = vntBlank
        If vntValue = "" Then
            vntBlank = DBNull.Value
        End If
    End Sub

    'helper function to convert null value to a value if desired
    Public Sub ZeroToNull(ByRef vntValue As Object)

        ' The string form is compared, so the integer 0 and the string "0" both become DBNull,
        ' while "00" stays as it is.
        If CStr(vntValue) = "0" Then
            vntValue = DBNull.Value
        End If
    End Sub
    Public Function txtUpCase(ByVal txtBox As TextBox) As Int16
        ' Asc reads only the first character of the uppercased text, e.g. "abc" gives 65; empty
        ' text returns the default 0.
        If txtBox.Text <> "" Then txtUpCase = Asc(UCase(txtBox.Text))

    End Function
    ''' <summary>
    ''' Rebuilds a SELECT from the array GetSQLParts fills: slot 0 fields, 1 table, 2 criteria, 3
    ''' sort; slot 4 (the sort alias) is not used.
    ''' </summary>
    Public Function JoinSQLParts(ByRef vntParts As Object, Optional ByVal strCriteria As String = Nothing) As String

        Dim strSql As String

        strSql = "SELECT " & vntParts(0) & " FROM " & vntParts(1)
        If Not strCriteria = Nothing Then
            ' A leading AND is stripped from the extra criteria so they can open the WHERE clause,
            ' e.g. "AND x=1" becomes " x=1" and gives "WHERE  x=1".
            strSql += " WHERE " & IIf(Left(Trim(UCase(strCriteria)), 3) = "AND", Mid(Trim(strCriteria), 4), strCriteria)
        End If
        ' The stored criteria from slot 2 are ANDed after the extra criteria, or start the WHERE
        ' clause when no extra criteria are given.
        If Not vntParts(2) = Nothing Then
            If strCriteria = Nothing Then
                strSql += " WHERE " & vntParts(2)
            Else
                strSql += " AND " & vntParts(2)
            End If
        End If
        If Not vntParts(3) = Nothing Then
            strSql += " ORDER BY " & vntParts(3)
        End If

        JoinSQLParts = strSql

    End Function
    ''' <summary>
    ''' Splits a single SELECT into its parts by searching for keywords from the end of the
    ''' statement backwards: ORDER BY, then WHERE, then FROM, then SELECT, cutting each clause off
    ''' strSql before the next search. On any error the handler falls through, so the result is
    ''' False and the error is not raised again.
    ''' </summary>
    Public Function GetSQLParts(ByVal strSql As String, ByRef vntParts As Object, Optional ByVal enmPart As SQLPARTS = SQLPARTS.enmAll, Optional ByVal blnHasSubquery As Boolean = False) As Boolean

        Const strPROCEDURE As String = "GetSQLParts"

        Dim strCriteria As String
        Dim strTableName As String
        Dim strFields As String
        Dim strPhrase As String
        Dim strSort As String = String.Empty

        On Error GoTo badexit

        vntParts = ""
        strSql = Trim(strSql)
        If Len(strSql) < 0 Then Return True

        ' Slots 0 to 4 receive fields, table, criteria, sort and sort alias; only the slots chosen
        ' by enmPart are filled, and the rest stay Nothing.
        ReDim vntParts(5)

        strCriteria = ""
        strTableName = ""
        strFields = ""

        ' The last ORDER BY is used, so an ORDER BY inside an earlier subquery is left in place.
        If InStrRev(strSql, " ORDER BY ", , CompareMethod.Text) > 0 Then
            strPhrase = Mid$(strSql, InStrRev(strSql, " ORDER BY ", , CompareMethod.Text))
            strSql = Replace(strSql, strPhrase, "")
            strSort = Replace(strPhrase, " ORDER BY ", "", , , CompareMethod.Text)
        End If
        ' The first WHERE is used, so everything after it, including a subquery's own WHERE, goes
        ' into the criteria.
        If InStr(1, strSql, " WHERE ", CompareMethod.Text) > 0 Then
            strPhrase = Mid$(strSql, InStr(1, strSql, " WHERE ", CompareMethod.Text))
            strSql = Replace(strSql, strPhrase, "")
            ' With blnHasSubquery only the first " WHERE " keyword is removed from the phrase,
            ' which keeps a subquery's WHERE inside the criteria text.
            If blnHasSubquery Then
                strCriteria = Replace(strPhrase, " WHERE ", "", , 1, CompareMethod.Text)
            Else
                strCriteria = Replace(strPhrase, " WHERE ", "", , , CompareMethod.Text)
            End If
        End If
        If InStr(1, strSql, " FROM ", CompareMethod.Text) > 0 Then
            strPhrase = Mid$(strSql, InStr(1, strSql, " FROM ", CompareMethod.Text))
            strSql = Replace(strSql, strPhrase, "")
            strTableName = Replace(strPhrase, " FROM ", "", , , CompareMethod.Text)
        End If
        If InStr(1, strSql, "SELECT ", CompareMethod.Text) > 0 Then
            ' Adding 7 skips past "SELECT " and keeps everything up to where FROM was cut off.
            strFields = Mid$(strSql, InStr(1, strSql, "SELECT ", CompareMethod.Text) + 7)
        End If

        Dim strSortAlias As String = ""
        Dim strField, strDirection As String
        ' Builds a sort list that uses the select-list aliases. Example: fields "a.Name AS N,
        ' b.Id" with sort "a.Name DESC" give direction " DESC", a match at 1, the field text
        ' "a.Name AS N", the alias "N", and the final sort alias "N DESC".
        If Trim(strSort) <> "" Then

            Dim arrSort As Object

            arrSort = Split(strSort, ",")

            Dim i, j As Integer

            For j = 0 To UBound(arrSort)
                strField = ""
                strDirection = ""

                ' Remove Sort Direction
                i = InStrRev(arrSort(j), " ASC", , CompareMethod.Text)
                If i > 0 Then
                    strDirection = Mid(arrSort(j), i)
                Else
                    i = InStrRev(arrSort(j), " DESC", , CompareMethod.Text)
                    If i > 0 Then
                        strDirection = Mid(arrSort(j), i)
                    End If
                End If
                ' Both direction words are removed so the bare column text can be matched in the
                ' field list; the replace is case-sensitive, unlike the search above.
                arrSort(j) = Replace(Replace(arrSort(j), " DESC", ""), " ASC", "")
                ' A case-sensitive search for the sort column in the select list; the field text
                ' runs to the next comma, or to the end of the list when no comma follows.
                i = InStr(1, strFields, Trim(arrSort(j)), CompareMethod.Binary)
                If i > 0 Then
                    Dim k As Integer

                    ' field/table name appears in strFields; see if an alias name is assigned to it
                    k = InStr(i, strFields, ",", CompareMethod.Binary)
                    If k > 0 Then
                        strField = Mid$(strFields, i, k - i)
                    End If
                    If Trim(strField) = "" Then
                        strField = Mid$(strFields, i)
                    End If
                    ' see if it is a calculated field
                    If Trim(strField) <> "" Then
                        i = InStr(1, strField, " AS ", CompareMethod.Text)
                        ' An " AS " inside the matched field means it is aliased or calculated, so
                        ' the alias after it is used; otherwise the sort term itself is used.
                        If i > 0 Then
                            strField = Mid$(strField, i + 4)
                        Else
                            strField = CStr(arrSort(j))
                        End If
                    End If
                Else
                    strField = CStr(arrSort(j))
                End If
                If Trim(strField) <> "" Then
                    ' remove Table name and take the last part
                    i = InStr(1, strField, ".", CompareMethod.Binary)
                    ' Only the text after the first dot is kept, so "t.Col" becomes "Col".
                    If i > 0 Then strField = Mid$(strField, i + 1)
                    strSortAlias = strSortAlias & IIf(Len(strSortAlias) > 0, ",", "") & strField & strDirection
                End If
            Next j
            ' If no term produced a field, the original sort text is used as the alias list.
            If Len(strSortAlias) = 0 Then strSortAlias = strSort
        End If

        If enmPart = SQLPARTS.enmFields Or SQLPARTS.enmAll = enmPart Then vntParts(0) = strFields
        If enmPart = SQLPARTS.enmTableName Or SQLPARTS.enmAll = enmPart Then vntParts(1) = strTableName
        If enmPart = SQLPARTS.enmCriteria Or SQLPARTS.enmAll = enmPart Then vntParts(2) = strCriteria
        If enmPart = SQLPARTS.enmSort Or SQLPARTS.enmAll = enmPart Then vntParts(3) = strSort
        If enmPart = SQLPARTS.enmsortAlias Or SQLPARTS.enmAll = enmPart Then vntParts(4) = strSortAlias

        Return True

badexit:

    End Function
    ''' <summary>
    ''' Reads a string of binary digits, with the rightmost digit as bit 0, e.g. "101" gives 1*1 +
    ''' 0*2 + 1*4 = 5. Each character goes through Val, so digits other than 0 and 1 add that digit
    ''' times the power of two.
    ''' </summary>
    Public Function EncodeRights(ByVal strRight As String) As Long

        Dim i As Integer
        Dim lngRight As Long
        Dim strTempRights As String

        strTempRights = StrReverse(strRight)

        For i = 0 To Len(strTempRights) - 1
            lngRight = lngRight + Val(Mid$(strTempRights, i + 1, 1)) * 2 ^ i
        Next i

        EncodeRights = lngRight

    End Function
    ''' <summary>
    ''' This is the inverse of EncodeRights: the bits are collected least significant first, padded
    ''' to 36 characters and then reversed, so 5 gives 33 zeros followed by "101", and 0 gives 36
    ''' zeros.
    ''' </summary>
    Public Function DecodeRights(ByVal lngRight As Long) As String

        Dim strTemp As String = String.Empty

        Do
            strTemp = strTemp & (lngRight Mod 2)
            ' Int drops the half that division leaves, so 5 becomes 2, then 1, then 0, which ends
            ' the loop.
            lngRight = Int(lngRight / 2)
        Loop Until lngRight <= 0

        DecodeRights = StrReverse(strTemp.PadRight(36, "0"c))

    End Function

    'helper function to display error message
    Public Sub DisplayError(ByRef objResp As Object)
        ' The response is late-bound, so any object that has a Redirect method taking a path
        ' works; the path is relative to the current page.
        objResp.Redirect("../Forms/Error.aspx")
    End Sub

    'helper function to display error message
    Public Sub DisplayLogin(ByRef objResp As Object)
        objResp.Redirect("../Forms/UserLogin.aspx")
    End Sub

    'helper function to populate combo using recordset
    Public Function FillCombo(ByRef cboCombo As Object, ByVal strQuery As String, _
                              ByVal strTextField As String, Optional ByVal strValueField As String = "", _
                              Optional ByVal blInsertBlank As Boolean = False, _
                              Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "") As Boolean

        Const strPROCEDURE As String = "FillCombo"
        Dim mvarData As DataView
        Dim objDBFunc As clsDBFunctions

        mvarData = New DataView
        objDBFunc = New clsDBFunctions

        On Error GoTo badexit

        ' The list is cleared first, so repeated calls replace the items instead of adding to
        ' them.
        cboCombo.Items.Clear
        If Trim(strFilter) <> "" Then
            'check if the string contains where clause
            If InStr(strQuery, " WHERE ", CompareMethod.Text) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery & strFilter
        End If

        If Trim(strSort) <> "" Then
            'check if the string contains order by clause
            If InStr(strQuery, " ORDER BY", CompareMethod.Text) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery & strSort
        End If

        With objDBFunc
            .SQLQuery = strQuery
            ' If GetReadOnlyData reports failure, nothing is bound and the function returns False
            ' through exitfunc.
            If Not .GetReadOnlyData(mvarData, Nothing) Then GoTo exitfunc

            cboCombo.DataTextField = strTextField
            cboCombo.DataValueField = strValueField
            cboCombo.DataSource = mvarData
            cboCombo.DataBind

            ' The blank item is inserted after DataBind, because binding replaces the item list.
            If blInsertBlank Then cboCombo.Items.Insert(0, New ListItem("", ""))
        End With
        FillCombo = True
exitfunc:
        objDBFunc = Nothing
        mvarData = Nothing
        Exit Function
' Errors are raised again with this procedure's name, so the Resume lines after Err.Raise are not
' reached.
badexit:
        objDBFunc = Nothing
        mvarData = Nothing
        Err.Raise(Err.Number, strPROCEDURE, Err.Description)
        Resume exitfunc
        Resume

    End Function

    'helper function to populate combo using recordset
    Public Function FillIncidentIdCombo(ByRef cboCombo As Object, ByVal strQuery As String) As Boolean

        Dim mvarData As New DataView
        Dim objCmd As New SqlCommand
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim sqlConn As SqlConnection = Nothing

        Try
            ' This method reads the connection string from the SP_ConnectionString app setting
            ' itself instead of going through clsDBFunctions; a missing setting fails on ToString.
            sqlConn = New SqlConnection(System.Configuration.ConfigurationManager.AppSettings("SP_ConnectionString").ToString())
            sqlConn.Open()
            objCmd = New SqlCommand(strQuery, sqlConn)
            objCmd.CommandText = strQuery
            DA.SelectCommand = objCmd
            DA.Fill(DS)

            mvarData = DS.Tables(0).DefaultView

            cboCombo.DataTextField = "inc_num_IncidentId"
            cboCombo.DataValueField = "inc_num_IncidentId"
            cboCombo.DataSource = mvarData
            cboCombo.DataBind()

            ' The blank item and the "General" item (value "0") are inserted after binding, so
            ' they appear above the incident rows.
            cboCombo.Items.Insert(0, New ListItem("", ""))
            cboCombo.Items.Insert(1, New ListItem("General", "0"))
            Return True

        Catch ex As Exception
            ' Only the message is kept in the new exception; the original type and stack trace are
            ' lost to callers.
            Throw New Exception(ex.Message)
        Finally
            ' The connection is closed whether or not the fill succeeded.
            If sqlConn IsNot Nothing Then sqlConn.Close()
            objCmd = Nothing
            DA = Nothing
            DS = Nothing
        End Try

    End Function

    'helper function to populate combo using recordset
    Public Function FillHTMLCombo(ByRef cboCombo As Object, ByVal strQuery As String, _
                                  ByVal strTextField As String, Optional ByVal strValueField As String = "", _
                                  Optional ByVal blInsertBlank As Boolean = False, _
                                  Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "") As Boolean

        Const strPROCEDURE As String = "FillHTMLCombo"
        Dim mvarData As DataView
        Dim objDBFunc As clsDBFunctions
        Dim objItem As ListItem

        mvarData = New DataView
        objDBFunc = New clsDBFunctions

        On Error GoTo badexit

        cboCombo.Items.Clear
        If Trim(strFilter) <> "" Then
            If InStr(strQuery, " WHERE ", CompareMethod.Text) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery & strFilter
        End If

        If Trim(strSort) <> "" Then
            If InStr(strQuery, " ORDER BY ", CompareMethod.Text) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery & strSort
        End If

        With objDBFunc
            .SQLQuery = strQuery
            If Not .GetReadOnlyData(mvarData, Nothing) Then GoTo exitfunc

            With mvarData
                ' Items are built by hand instead of being bound; an empty result adds nothing,
                ' not even the blank item.
                If .Count > 0 Then
                    If blInsertBlank Then
                        objItem = New ListItem()
                        objItem.Text = ""
                        objItem.Value = ""
                        cboCombo.Items.Add(objItem)
                    End If

                    Dim i As Integer
                    For i = 0 To .Count - 1
                        ' Rows whose text column is blank or null are skipped; appending "" turns
                        ' a null into an empty string before CStr.
                        If Trim(CStr(.Item(i).Item(strTextField) & "")) <> "" Then
                            objItem = New ListItem()
                            objItem.Text = CStr(.Item(i).Item(strTextField) & "")
                            ' Without a value field, ListItem.Value falls back to the item's text.
                            If Len(Trim(strValueField)) > 0 Then objItem.Value = CStr(.Item(i).Item(strValueField) & "")
                            cboCombo.Items.Add(objItem)
                        End If
                    Next
                End If
            End With
        End With
        FillHTMLCombo = True
exitfunc:
        objDBFunc = Nothing
        objItem = Nothing
        mvarData = Nothing
        Exit Function
badexit:
        objDBFunc = Nothing
        mvarData = Nothing
        Err.Raise(Err.Number, strPROCEDURE, Err.Description)
        Resume exitfunc
        Resume

    End Function

    'helper function to prepare safe string for sql query
    Public Function Str2SQL(ByVal strValue As Object) As String

        ' Appending "" turns Nothing into an empty string, so Nothing, empty and all-space input
        ' all give the unquoted word Null.
        Dim strTemp As String = CStr(strValue & "")

        If Len(Trim(strTemp)) = 0 Then
            Str2SQL = "Null"
        Else
            ' Single quotes are doubled inside the quoted literal, e.g. O'Brien becomes
            ' 'O''Brien'.
            Str2SQL = "'" & Replace(strTemp, "'", "''") & "'"
        End If

    End Function

    Public Function DecryptStringNew(ByVal encrString As String) As String
        Dim byteArray() As Byte
        ' This reverses EncryptStringNew: Base64 back to bytes, read as ASCII; a string that is
        ' not valid Base64 throws FormatException.
        byteArray = Convert.FromBase64String(encrString)
        DecryptStringNew = System.Text.Encoding.ASCII.GetString(byteArray)
    End Function

    Public Function EncryptStringNew(ByVal strEncrypted As String) As String
        ' The text is Base64-encoded from its ASCII bytes, so characters outside ASCII come back
        ' as '?'.
        EncryptStringNew = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(strEncrypted))
    End Function

    Public Function Decrypt(ByVal sInput As String, ByVal nLength As Integer) As String
        Dim sTemp As String = Trim(sInput)

        ' Pad out string if necessary so that decrypt will work.
        If Len(sTemp) < nLength Then
            ' The padding comes from a literal of eight spaces, so at most eight spaces are added.
            sTemp = sTemp & Left$("        ", nLength - Len(sTemp))
        End If

        ' Decrypt the specified string
        Dim sTempOut As String = ""
        Dim i As Integer
        ' The loop runs over the trimmed length, and each character's code is reduced by 100 plus
        ' its 1-based position, e.g. code 205 at position 2 gives 103.
        For i = 1 To Len(Trim(sTemp))
            sTempOut = sTempOut & Chr(Asc(Mid$(sTemp, i, 1)) - 100 - i)
        Next

        Decrypt = sTempOut
    End Function

    'helper function to Encrypt and Decrypt password
    Public Function EncryptString(ByVal strInput_IN As String) As String

        Dim i As Integer
        Dim strTemp As String = String.Empty

        For i = 1 To Len(strInput_IN)
            ' Each character code is XORed with 30; doing it twice restores the input, e.g. 'A'
            ' (65) becomes '_' (95) and back again.
            strTemp &= Chr(Asc(Mid(strInput_IN, i, 1)) Xor 30)
        Next

        Return strTemp

    End Function
    ''' <summary>
    ''' Same transformation as EncryptString, so either method undoes the other.
    ''' </summary>
    Public Function DecryptString(ByVal strInput_IN As String) As String

        Dim i As Integer
        Dim strTemp As String = String.Empty

        For i = 1 To Len(strInput_IN)
            strTemp &= Chr(Asc(Mid(strInput_IN, i, 1)) Xor 30)
        Next

        Return strTemp

    End Function
    ''' <summary>
    ''' Reads a byte array such as one produced by EncryptPassword, stopping at the first zero byte.
    ''' DBNull returns Nothing, and any exception returns the literal text "False".
    ''' </summary>
    Public Function DecryptPassword(ByVal arrBytPass As Object) As String

        Dim i As Integer
        Dim strInput_IN As String = String.Empty
        Dim k As Long
        Dim strChar As String

        DecryptPassword = Nothing

        Try
            If IsDBNull(arrBytPass) Then Exit Function
            ' decrypt password
            For i = LBound(arrBytPass) To UBound(arrBytPass)
                If arrBytPass(i) = 0 Then Exit For
                k = arrBytPass(i)
                strInput_IN = strInput_IN & Chr(k)
            Next i

            For i = 1 To Len(strInput_IN)
                strChar = Mid$(strInput_IN, i, 1)
                ' Subtracts 4 times the 1-based position from each character code, undoing the
                ' addition in EncryptPassword.
                Mid$(strInput_IN, i, 1) = Chr(Asc(strChar) - 4 * i)
            Next i
        Catch ex As Exception
            strInput_IN = "False"
        End Try

        DecryptPassword = strInput_IN
    End Function

    'helper function to Encrypt and Decrypt password
    Public Function EncryptPassword(ByVal strPassword As String) As Byte()

        Dim arrBytPass() As Byte = Nothing
        Dim k As Long
        Dim strChar As String

        ' Adds 4 times the 1-based position to each character code, e.g. "ab" becomes codes 101
        ' and 106; strPassword is passed ByVal, so the caller's string is not changed.
        For i As Integer = 1 To Len(strPassword)
            strChar = Mid$(strPassword, i, 1)
            Mid$(strPassword, i, 1) = Chr(Asc(strChar) + 4 * i)
        Next i

        For i As Integer = 1 To Len(strPassword)
            ' The array grows by one element per character; an empty password returns Nothing.
            ReDim Preserve arrBytPass(i - 1)
            k = Asc(Mid(strPassword, i, 1))
            ' A shifted code above 255 does not fit a Byte, so CType throws OverflowException.
            arrBytPass(i - 1) = CType(k, Byte)
        Next

        Return arrBytPass

    End Function

    'helper function to verify a valid session
    Public Function IsValidSession(ByRef objSession As Object, ByRef objResp As Object) As Boolean

        Dim blOK As Boolean = False

        ' A session counts as valid only when it is present and its fixed key holds a value.
        If Not objSession Is Nothing Then
            If objSession("OceanSide") <> Nothing Then
                blOK = True
            End If
        End If

        Return blOK


    End Function
    Public Sub DiaplayNoRights(ByRef objResp As Object, ByVal intButIndex As Integer, ByVal intTabIndex As Integer, Optional ByVal strMsg As String = "")
        ' The button and tab indexes are passed in the query string for the no-rights page.
        objResp.Redirect("../Forms/NoRights.aspx?ButIndex=" & intButIndex & "&TabIndex=" & intTabIndex)
    End Sub
    Public Sub CloseForm(ByRef objResp As Object, Optional ByVal strPage As String = "")
        ' With no page given, this goes to the product page with ButIndex 0; Redirect below uses
        ' ButIndex 2 instead.
        If Trim(strPage) = "" Then strPage = "../Forms/Product.aspx?ButIndex=0&TabIndex=0"
        objResp.Redirect(strPage)
    End Sub
    Public Sub Redirect(ByRef objResp As Object, Optional ByVal strPage As String = "")
        If Trim(strPage) = "" Then strPage = "../Forms/Product.aspx?ButIndex=2&TabIndex=0"
        objResp.Redirect(strPage)
    End Sub
    ''' <summary>
    ''' Returns strField from the first row, or DBNull when there are no rows, and also fills
    ''' colData with every column of that row keyed by column caption. If GetReadOnlyData fails, the
    ''' result is Nothing and colData is not touched.
    ''' </summary>
    Public Function GetFieldValue(ByVal strQuery As String, ByVal strField As String, _
                                  Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "", _
                                  Optional ByRef colData As Collection = Nothing) As Object

        Const strPROCEDURE As String = "GetFieldValue"
        Dim mvarData As DataView
        Dim objDBFunc As clsDBFunctions

        mvarData = New DataView
        objDBFunc = New clsDBFunctions

        On Error GoTo badexit

        If Trim(strFilter) <> "" Then
            If InStr(strQuery, " WHERE ", CompareMethod.Text) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery & strFilter
        End If

        If Trim(strSort) <> "" Then
            If InStr(strQuery, " ORDER BY ", CompareMethod.Text) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery & strSort
        End If

        Dim i As Integer
        With objDBFunc
            .SQLQuery = strQuery
            If Not .GetReadOnlyData(mvarData, Nothing) Then GoTo exitfunc

            With mvarData
                If .Count > 0 Then
                    GetFieldValue = mvarData.Item(0).Item(strField)
                Else
                    GetFieldValue = DBNull.Value
                End If
                ' colData is always replaced with a new Collection, so callers get an empty one
                ' when no rows match.
                colData = New Collection

                If .Count > 0 Then
                    For i = 0 To .Table.Columns.Count - 1
                        ' Collection keys must be unique, so two columns with the same caption
                        ' raise an error, which is raised again through badexit.
                        colData.Add(mvarData.Item(0).Item(i), mvarData.Table.Columns(i).Caption)
                    Next
                End If
            End With
        End With
exitfunc:
        objDBFunc = Nothing
        mvarData = Nothing
        Exit Function
badexit:
        objDBFunc = Nothing
        mvarData = Nothing
        Err.Raise(Err.Number, strPROCEDURE, Err.Description)
        Resume exitfunc
        Resume

    End Function

    'helper function to populate combo with months or years
    Public Function FillHTMLStaticCombo(ByRef cboCombo As HtmlControls.HtmlSelect, _
                                        Optional ByVal blIsMonth As Boolean = False, _
                                        Optional ByVal blInsertBlank As Boolean = False) As Boolean
        Const strPROCEDURE As String = "FillHTMLStaticCombo"
        Dim lngStartNum, lngEndNum As Integer
        On Error GoTo badexit

        cboCombo.Items.Clear()
        'insert blank record if desired
        If blInsertBlank Then
            Dim objItem As New ListItem()
            objItem.Text = ""
            objItem.Value = ""
            cboCombo.Items.Add(objItem)
        End If
        ' Month mode adds 1 to 12, shown as full month names in the current culture; year mode
        ' adds 1980 to 2500. The value is always the number.
        If blIsMonth Then
            lngStartNum = 1
            lngEndNum = 12
        Else
            lngStartNum = 1980
            lngEndNum = 2500
        End If
        Do While lngStartNum <= lngEndNum
            Dim objItem As New ListItem()
            If blIsMonth = True Then
                objItem.Text = MonthName(lngStartNum, False)
            Else
                objItem.Text = lngStartNum
            End If
            objItem.Value = lngStartNum
            cboCombo.Items.Add(objItem)
            lngStartNum = lngStartNum + 1
        Loop

        FillHTMLStaticCombo = True
exitfunc:
        Exit Function
badexit:
        Err.Raise(Err.Number, strPROCEDURE, Err.Description)
        Resume exitfunc
        Resume

    End Function
    ''' <summary>
    ''' Escapes text for use inside a JavaScript string literal; objServer is not read.
    ''' </summary>
    Public Function ReplaceChars(ByVal strValue As String, Optional ByRef objServer As Object = Nothing, _
                                 Optional ByVal blTrim As Boolean = True) As String
        If blTrim Then strValue = Trim(strValue)
        If Len(strValue) = 0 Then
            Return strValue
        End If

        ' Backslashes are doubled first, so the backslashes added by the later replaces are not
        ' doubled again.
        strValue = Replace(strValue, "\", "\\")
        strValue = Replace(strValue, "'", "\'")
        ' CRLF is replaced before a lone LF so the pair becomes a single \n; a lone CR is left as
        ' it is.
        strValue = Replace(strValue, Chr(13) & Chr(10), "\n")
        strValue = Replace(strValue, Chr(34), "\" & Chr(34))
        strValue = Replace(strValue, Chr(10), "\n")

        Return strValue
    End Function

    'helper function to prepare safe string for html
    Public Function ReplaceSpecialChars(ByVal strValue As String, ByRef objServer As Object, Optional ByVal blTrim As Boolean = True) As String
        If blTrim Then strValue = Trim(strValue)
        If Len(strValue) = 0 Then
            Return strValue
        End If

        ' Same escaping steps in the same order as ReplaceChars.
        strValue = Replace(strValue, "\", "\\")
        strValue = Replace(strValue, "'", "\'")
        strValue = Replace(strValue, Chr(13) & Chr(10), "\n")
        strValue = Replace(strValue, Chr(34), "\" & Chr(34))
        strValue = Replace(strValue, Chr(10), "\n")

        Return strValue

    End Function
    ''' <summary>
    ''' Hides the last row of the DetailsView, which holds its command buttons, but only when a
    ''' footer row exists.
    ''' </summary>
    Public Shared Function hideDTLVCommandRow(ByRef dtlv As System.Web.UI.WebControls.DetailsView) As Boolean
        hideDTLVCommandRow = False
        If Not IsNothing(dtlv.FooterRow) Then
            Dim rowIndex As Integer = dtlv.Rows.Count - 1
            ' With only one row (index 0), nothing is hidden, but True is still returned because
            ' the footer exists.
            If rowIndex > 0 Then  'Hide the command row
                dtlv.Rows(rowIndex).Visible = False

            End If
            hideDTLVCommandRow = True
        End If
        Return hideDTLVCommandRow
    End Function
End Class
