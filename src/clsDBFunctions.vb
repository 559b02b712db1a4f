Imports System.Data.SqlClient

''' <summary>
''' Holds one SqlConnection per instance, plus paging state (page size, current page, totals and
''' navigation flags) that carries over between calls on the same instance.
''' </summary>
Public Class clsDBFunctions
    '*=========================================================
    '* properties
    '*=========================================================
    Private m_cnMP2 As SqlConnection
    Private SqlTrans As SqlTransaction
    Private m_IsTransactionStarted As Boolean = False
    Private m_intConnectionTimeout As Integer
    Private m_strConnectionString As String
    Private m_strSQLQuery As String
    Private m_lngPageCount As Long
    Private m_lngTotalRec As Long
    Private m_lngPagesize As Long
    Private m_lngCurrentPage As Long
    Private m_lngCurPagesize As Long
    Private m_blFirst As Boolean
    Private m_blLast As Boolean
    Private m_blNext As Boolean
    Private m_blPrev As Boolean

    '* Summary:
    '*  Default constructor, uses config file settings
    '* Parameters:
    '*  N/A
    '* Returns:
    '* N/A
    '*===========================================
    Public Sub New()
        ' Reads the "ConnectionString" entry from the config file. If that entry is missing,
        ' the lookup yields Nothing and ToString throws.
        Me.ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
    End Sub

    '* Summary:
    '* Overload constructor, uses config file settings
    '* Parameters:
    '* N/A
    '* Returns:
    '* N/A
    Public Sub New(ByVal strDB As String)
        ' strDB is not used; this reads the same entry as the default constructor.
        Me.ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("ConnectionString").ToString()

    End Sub

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Connect to the database
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Function OpenDBConnection() As Boolean
        Try
            ' An open connection is reused, so calls share one connection until
            ' CloseDBConnection runs. A closed or broken one is replaced, not reopened.
            If (m_cnMP2 Is Nothing) OrElse m_cnMP2.State <> ConnectionState.Open Then
                m_cnMP2 = New SqlConnection
                With m_cnMP2
                    .ConnectionString = ConnectionString
                    .Open()
                End With
            End If
            ' This returns True or throws; it never returns False. A failed open therefore
            ' reaches callers as an exception, not through their Not OpenDBConnection()
            ' branches.
            Return True
        Catch ex As Exception
            m_cnMP2 = Nothing
            ' The field is cleared so the next call starts a fresh connection. Callers get a
            ' plain Exception carrying only the original message.
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Begin transaction or open the database connection
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Function BeginTransactions() As Boolean
        If OpenDBConnection() Then
            Try
                ' The transaction belongs to m_cnMP2. A failure to begin is caught here and
                ' reported only as a False result.
                SqlTrans = m_cnMP2.BeginTransaction()
                m_IsTransactionStarted = True
            Catch ex As Exception
                m_IsTransactionStarted = False

            End Try
        Else
            m_IsTransactionStarted = False
        End If

        Return m_IsTransactionStarted
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Commit transaction
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Sub CommitTransactions()
        ' And does not short-circuit, so OpenDBConnection runs even when no transaction is
        ' pending, and it may open a new connection.
        If OpenDBConnection() And m_IsTransactionStarted Then
            Try
                SqlTrans.Commit()
                m_IsTransactionStarted = False
            Catch ex As Exception
                ' After a failed commit the flag stays True, so RollBackTrans can still be
                ' tried. The exception is passed on.
                m_IsTransactionStarted = True
                Throw
            End Try
        End If
    End Sub

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Rollback transaction
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Sub RollBackTrans()
        If OpenDBConnection() And m_IsTransactionStarted Then
            Try
                SqlTrans.Rollback()
                m_IsTransactionStarted = False
            Catch ex As Exception
                m_IsTransactionStarted = True
            End Try
        End If
    End Sub

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Sets/Gets connection to database
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Property ConnectionString() As String
        Get
            Return m_strConnectionString
        End Get
        Set(ByVal Value As String)
            m_strConnectionString = Value
        End Set
    End Property

    Public Property ConnectionTimeout() As Integer
        Get
            Return m_intConnectionTimeout
        End Get
        Set(ByVal Value As Integer)
            m_intConnectionTimeout = Value
        End Set
    End Property

    Public Property SQLQuery() As String
        Get
            Return m_strSQLQuery
        End Get
        Set(ByVal Value As String)
            m_strSQLQuery = Value
        End Set
    End Property

    '*-------------------------------------------------------------------------
    '* DESCRIPTION:
    '* This function is used for reading the database table
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : ByRef dvData As DataView  - Data stored in the dataview
    '*           :  ByVal cmdRead As SqlCommand - Reference to the SQL command
    '*           :                                object
    '*-------------------------------------------------------------------------
    Public Function GetReadOnlyData(ByRef dvData As DataView, Optional ByVal cmdRead As SqlCommand = Nothing) As Boolean
        ' SQLQuery replaces whatever CommandText cmdRead had, so a passed command only brings
        ' its parameters and CommandType. Only the first result table is returned. A statement
        ' with no result set leaves no table, and Tables(0) throws.
        Dim sdaRead As SqlDataAdapter
        Dim dtsRead As DataSet
        Try
            If OpenDBConnection() Then
                If cmdRead Is Nothing Then
                    cmdRead = New SqlCommand()
                End If
                cmdRead.CommandText = SQLQuery
                cmdRead.Connection = m_cnMP2
                If m_IsTransactionStarted Then cmdRead.Transaction = SqlTrans
                sdaRead = New SqlDataAdapter()
                dtsRead = New DataSet
                sdaRead.SelectCommand = cmdRead
                sdaRead.Fill(dtsRead)
                dvData = dtsRead.Tables(0).DefaultView
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            ' The connection is closed on success too. The DataView stays usable because a
            ' filled DataSet holds no link to the connection.
            CloseDBConnection()
            cmdRead = Nothing
            dtsRead = Nothing
        End Try
    End Function

    '*-------------------------------------------------------------------------
    '* DESCRIPTION:
    '* This function is used for reading the database table
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : ByRef dsData As DataSet  - Data stored in the dataset
    '*           :  ByVal cmdQuery As SqlCommand - Reference to the SQL command
    '*           :                                 object
    '*-------------------------------------------------------------------------
    Public Function GetDataSet(ByRef dsData As DataSet, Optional ByVal cmdQuery As SqlCommand = Nothing) As Boolean
        On Error GoTo GetDataSet_Error
        Dim sdaQuery As SqlDataAdapter
        If Not OpenDBConnection() Then
            Return False 'give error message
        End If
        If cmdQuery Is Nothing Then cmdQuery = New SqlCommand
        sdaQuery = New SqlDataAdapter
        ' As in GetReadOnlyData, SQLQuery replaces the command text; a passed command only
        ' brings its parameters and type.
        cmdQuery.CommandText = SQLQuery
        cmdQuery.Connection = m_cnMP2
        If m_IsTransactionStarted Then cmdQuery.Transaction = SqlTrans
        dsData = New DataSet
        With sdaQuery
            .SelectCommand = cmdQuery
            .Fill(dsData)
        End With
        CloseDBConnection()
        cmdQuery = Nothing
        sdaQuery = Nothing
        Return True
GetDataSet_Error:
        CloseDBConnection()
        cmdQuery = Nothing
        sdaQuery = Nothing
        ' On failure the caller's dsData is set to Nothing before the error is raised again.
        dsData = Nothing
        Err.Raise(Err.Number, "GetDataSet", Err.Description)
        Resume
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Executes the SQL command
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : ByRef cmdQuery As SqlCommand   - Reference to the SQL command object
    '*----------------------------------------------------
    Public Function ExecuteQuery(Optional ByRef cmdQuery As SqlCommand = Nothing) As Boolean
        On Error GoTo ExecuteQuery_Error
        If Not OpenDBConnection() Then
            Return False 'give error message
        Else
            ' cmdQuery is ByRef, so a command created here is handed back to the caller, for
            ' example to read output parameters. On error it is set to Nothing instead.
            If cmdQuery Is Nothing Then cmdQuery = New SqlCommand
            With cmdQuery
                .CommandText = SQLQuery
                .Connection = m_cnMP2
                If m_IsTransactionStarted Then .Transaction = SqlTrans
                .ExecuteNonQuery()
            End With
        End If
        CloseDBConnection()
        Return True
ExecuteQuery_Error:
        CloseDBConnection()
        cmdQuery = Nothing
        Err.Raise(Err.Number, "ExecuteQuery", Err.Description)
        Resume
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Set limited reader
    '* PARAMS    :
    '*      ByRef drData As SqlDataReader
    '*      strTableName As String
    '*      [strFields] - Optional param - Fields to get from the table
    '*                    Defaults to *
    '*      [strFilter] - Filter Criteria - Optional param
    '*                    Defaults to blank
    '*      [strSort] - Sort order of data - Optional param
    '*                  Defaults to blank
    '*      [strSortAlias] - used when sorting by fields with aliases  - Optional param
    '*                       Defaults to blank
    '*      [blWasError] - is used to determin if error occures - Optional param
    '*                     Defaults to False
    '*      [strErrMsg] - holds the error message if any - Optional param
    '*                    Defaults to blank
    '* RETURNS: TRUE/FALSE
    '* SP used : spr_Lookup - to get the data
    '*----------------------------------------------------
    Public Function SetLimitedReader(ByRef drData As SqlDataReader, _
        ByVal strTableName As String, _
        Optional ByVal strFields As String = "*", _
        Optional ByVal strFilter As String = "", _
        Optional ByVal strSort As String = "", _
        Optional ByVal strSortAlias As String = "", _
        Optional ByRef blWasError As Boolean = False, _
        Optional ByRef strErrMsg As String = "") As Boolean
        Dim cmdQuery As SqlCommand
        Dim strOrderByMain As String = Nothing
        Dim strOrderBySub As String = Nothing
        Dim clsUtility As clsUtility
        Dim i As Integer
        Dim arrSortField As Object
        Dim intSort As Integer

        On Error GoTo GetLimitedDataset_Error
        blWasError = False
        strErrMsg = "DBFunctions.SetLimitedReader() failed."

        If Not OpenDBConnection() Then
            Return False 'give error message
        End If

        ' An empty sort becomes the ordinal "1", which in T-SQL orders by the first selected
        ' column. strSortAlias is overwritten too, so an alias passed with an empty sort is
        ' dropped.
        If Len(Trim(strSort)) = 0 Then
            strSort = "1"
            strSortAlias = "1"
        End If

        cmdQuery = New SqlCommand
        With cmdQuery
            ' Only a Pagesize of exactly 0 gets the default of 10; a negative value is kept. A
            ' CurrentPage below 1 becomes 1. Both are written back to the properties, so they
            ' carry over on this instance.
            If Pagesize = 0 Then Pagesize = 10
            If CurrentPage <= 0 Then CurrentPage = 1
            If Len(strSort) > 0 Then
                strOrderBySub = strSort
            Else
                strOrderBySub = ""
            End If
            ' With no alias, all three ORDER BY clauses are built from the same columns.
            If Len(Trim(strSortAlias)) = 0 Then strSortAlias = strOrderBySub
            'just in case if strSortAlias holds the sort field followed by the alias
            'then split it to sort a derived table
            intSort = InStr(1, strSortAlias, ",")
            ' strOrderByMain is strSortAlias with each direction flipped. "Name, Id DESC"
            ' becomes "Name DESC, Id ASC", and a bare "1" becomes "1 DESC". A field with no
            ' direction counts as ascending. A direction is only recognised when a space comes
            ' before it.
            If intSort > 0 Then
                arrSortField = Split(strSortAlias, ",")
                For i = 0 To UBound(arrSortField)
                    If InStr(1, arrSortField(i), " DESC") > 0 Then
                        arrSortField(i) = Replace(arrSortField(i), " DESC", " ASC")
                    ElseIf InStr(1, arrSortField(i), " ASC") > 0 Then
                        arrSortField(i) = Replace(arrSortField(i), " ASC", " DESC")
                    ElseIf Len(Trim(arrSortField(i))) > 0 Then
                        arrSortField(i) = arrSortField(i) & " DESC"
                    End If
                Next
                strOrderByMain = " ORDER BY " & Join(arrSortField, ",")
            ElseIf InStr(1, strSortAlias, " DESC") > 0 Then
                strOrderByMain = " ORDER BY " & Replace(strSortAlias, " DESC", " ASC")
            ElseIf InStr(1, strSortAlias, " ASC") > 0 Then
                strOrderByMain = " ORDER BY " & Replace(strSortAlias, " ASC", " DESC")
            ElseIf Len(Trim(strSortAlias)) > 0 Then
                strOrderByMain = " ORDER BY " & strSortAlias & " DESC"
            End If


            'append order by, as order by can be fields or numbers
            If Len(Trim(strOrderBySub)) > 0 Then
                strOrderBySub = " ORDER BY " & strOrderBySub
            End If
            If Len(Trim(strSortAlias)) > 0 Then
                strSortAlias = " ORDER BY " & strSortAlias
            End If

            .Connection = m_cnMP2
            .CommandText = "spr_LookupCount"
            .CommandType = CommandType.StoredProcedure
            clsUtility = New clsUtility()
            If Not clsUtility.AddParameterToCommand(cmdQuery, "@IN_TABLE", strTableName, DbType.String, ParameterDirection.Input) Then
                GoTo GetLimitedDataSet_CleanUp
            End If
            If Not clsUtility.AddParameterToCommand(cmdQuery, "@IN_CRITERIA", IIf(Len(strFilter) > 0, " WHERE " & strFilter, ""), DbType.String, ParameterDirection.Input) Then
                GoTo GetLimitedDataSet_CleanUp
            End If
            ' Any reader passed in by the caller is closed first, so a ByRef reader from an
            ' earlier call is not left open.
            If Not (drData Is Nothing) Then
                If Not (drData.IsClosed) Then drData.Close()
                drData = Nothing
            End If
            drData = cmdQuery.ExecuteReader(CommandBehavior.CloseConnection)
            ' With no count row the method still returns True after closing the connection.
            ' drData then still refers to the count reader.
            If Not drData.Read Then
                GoTo GetLimitedDataSet_CleanUp
            End If
            ' The count procedures must return a column named TOT in their first row.
            m_lngTotalRec = drData("TOT")
            .Parameters.Clear()
            ' With 23 records and Pagesize 10, intMod is 3 and PageCount is 2 + 1 = 3. With 20
            ' records intMod is 0 and PageCount is 2. Zero records gives PageCount 0.
            Dim intMod As Integer = m_lngTotalRec Mod Pagesize
            PageCount = (Int(m_lngTotalRec / Pagesize) + IIf(intMod > 0, 1, 0))
            ' A requested page at or past the last is pulled back to the last page, whose size
            ' is the remainder. In the 23/10 case page 5 becomes page 3 with CurPagesize 3.
            ' With zero records CurrentPage becomes 0 and CurPagesize stays Pagesize.
            If PageCount <= CurrentPage Then
                CurPagesize = IIf(intMod > 0, intMod, Pagesize)
                CurrentPage = PageCount
            Else
                CurPagesize = Pagesize
            End If
            .CommandText = "spr_Lookup"
            .CommandType = CommandType.StoredProcedure

            '*-------------------------
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_TABLE", strTableName, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_FIELDS", strFields, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_ORDERBYSUB", strOrderBySub, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_ORDERBYMAIN1", strOrderByMain, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_ORDERBYMAIN2", strSortAlias, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_PAGESIZE", CurPagesize, DbType.Int32, ParameterDirection.Input)
            ' Pagesize * CurrentPage is the row count through the end of the current page at
            ' full size: page 3 of size 10 gives 30. @IN_PAGESIZE is how many of those rows
            ' form the page, 3 on a short last page.
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_MAXSIZE", Pagesize * CurrentPage, DbType.Int64, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_CRITERIA", IIf(Len(strFilter) > 0, " WHERE " & strFilter, ""), DbType.String, ParameterDirection.Input)

            If Not (drData Is Nothing) Then
                If Not (drData.IsClosed) Then drData.Close()
                drData = Nothing
            End If

            'To limit the nesting of SELECT statements, recreation of database connection 
            'at this point is unavoidable [nesting limit=32]
            OpenDBConnection()
            'Events are rather placed in this function (regardless of them being called by the information from some other database)
            'because recreation of the connection leads to original m_cnMP2 being overwritten by second query information.
            .Connection = m_cnMP2
            ' Closing the count reader with CloseConnection also closed m_cnMP2, so
            ' OpenDBConnection has built a new connection and the command must be pointed at
            ' it before executing. The page reader goes back to the caller still open; the
            ' caller must close it, which also closes that connection.
            drData = .ExecuteReader(CommandBehavior.CloseConnection)

            .Parameters.Clear()
            cmdQuery = Nothing
            ' IsFirst and IsPrevious are both True when a page exists before this one. IsNext
            ' and IsLast are both True when one exists after it. Page 2 of 3 sets all four;
            ' page 1 of 1 sets none.
            IsFirst = CurrentPage > 1
            IsNext = CurrentPage < PageCount
            IsLast = CurrentPage < PageCount
            IsPrevious = CurrentPage > 1

        End With
        strErrMsg = ""
        Return True


GetLimitedDataSet_CleanUp:

        CloseDBConnection()
        cmdQuery = Nothing
        ' This exit is taken when a parameter cannot be added or the count gives no row; it
        ' reports True.
        Return True
        '*----------------------------------------------------
        '* [Error Handling] on getting the data
        '*----------------------------------------------------
GetLimitedDataset_Error:
        If Not (drData Is Nothing) Then
            If Not (drData.IsClosed) Then drData.Close()
        End If
        drData = Nothing
        CloseDBConnection()
        cmdQuery = Nothing
        PageCount = 0
        CurrentPage = 0
        IsFirst = False
        IsNext = False
        IsLast = False
        IsPrevious = False
        blWasError = True
        ' strErrMsg was set on entry, so the raised message always starts with the method
        ' name; it is cleared only on success. Paging state is reset to zero before the error
        ' is raised again.
        Err.Raise(Err.Number, "clsDBFunctions", strErrMsg & vbNewLine & Err.Description)
        Resume
    End Function


    '*---------------------------------------------------------------------------
    '* DESCRIPTION:
    '* Execute SQL scalar statement that returns the first row/first column only
    '* RETURNS   :
    '* PARAMS    : ByVal strSql As String - the SQL statement
    '*           :                                         statement
    '*---------------------------------------------------------------------------
    Public Function getExecuteScalar(ByVal strSql As String) As Object
        ' Runs strSql as plain text and yields the first column of the first row.
        Dim getCmdScalar As Object = Nothing
        On Error GoTo ExecuteScalar_Error
        Dim cmdScalar As SqlCommand
        If Not OpenDBConnection() Then
            Return False 'give error message
        Else
            cmdScalar = New SqlCommand
            With cmdScalar
                .Connection = m_cnMP2
                .CommandText = strSql
                .CommandType = CommandType.Text
                If m_IsTransactionStarted Then .Transaction = SqlTrans
            End With
            getCmdScalar = cmdScalar.ExecuteScalar()
        End If
        CloseDBConnection()
        cmdScalar = Nothing
        Return getCmdScalar
ExecuteScalar_Error:
        CloseDBConnection()
        cmdScalar = Nothing
        Err.Raise(Err.Number, "clsDBFunctions", Err.Description)
        Resume
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Sets/Gets total page count
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Property PageCount() As Long
        Get
            Return m_lngPageCount
        End Get
        Set(ByVal Value As Long)
            m_lngPageCount = Value
        End Set
    End Property
    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Sets/Gets current page no
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Property CurrentPage() As Long
        Get
            Return m_lngCurrentPage
        End Get
        Set(ByVal Value As Long)
            m_lngCurrentPage = Value
        End Set
    End Property
    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Sets/Gets total no of records in the query
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Property TotalRecordsCount() As Long
        Get
            Return m_lngTotalRec
        End Get
        Set(ByVal Value As Long)
            m_lngTotalRec = Value
        End Set
    End Property
    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Sets/Gets no of records to bind in 1 page
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Property Pagesize() As Long
        Get
            Return m_lngPagesize
        End Get
        Set(ByVal Value As Long)
            m_lngPagesize = Value
        End Set
    End Property
    Public Property CurPagesize() As Long
        Get
            Return m_lngCurPagesize
        End Get
        Set(ByVal Value As Long)
            m_lngCurPagesize = Value
        End Set
    End Property
    '*----------------------------------------------------
    '* DESCRIPTION:
    '* To know whether current page is first page
    '* PARAMS    : N/A
    '*             Even with the help of Currentpage
    '*              - this was more handy
    '*----------------------------------------------------
    Public Property IsFirst() As Boolean
        Get
            Return m_blFirst
        End Get
        Set(ByVal Value As Boolean)
            m_blFirst = Value
        End Set
    End Property
    '*----------------------------------------------------
    '* DESCRIPTION:
    '* To know whether current page is last page
    '* PARAMS    : N/A
    '*             Even with the help of Currentpage and PageCount
    '*              - this was more handy
    '*----------------------------------------------------
    Public Property IsLast() As Boolean
        Get
            Return m_blLast
        End Get
        Set(ByVal Value As Boolean)
            m_blLast = Value
        End Set
    End Property
    '*----------------------------------------------------
    '* DESCRIPTION:
    '* To know whether current page is not last page
    '* PARAMS    : N/A
    '*             Even with the help of Currentpage - this was more handy
    '*----------------------------------------------------
    Public Property IsNext() As Boolean
        Get
            Return m_blNext
        End Get
        Set(ByVal Value As Boolean)
            m_blNext = Value
        End Set
    End Property
    '*----------------------------------------------------
    '* DESCRIPTION:
    '* To know whether current page is not first page
    '* PARAMS    : N/A
    '*             Even with the help of Currentpage - this was more handy
    '*----------------------------------------------------
    Public Property IsPrevious() As Boolean
        Get
            Return m_blPrev
        End Get
        Set(ByVal Value As Boolean)
            m_blPrev = Value
        End Set
    End Property

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Reset all variables for next search
    '* PARAMS    : N/A
    '*----------------------------------------------------
    Public Sub SetAllFalse()
        ' Pagesize and TotalRecordsCount are kept, so a new search keeps the same page size.
        PageCount = 0
        CurrentPage = 0
        IsFirst = False
        IsNext = False
        IsLast = False
        IsPrevious = False
    End Sub

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Set limited dataset
    '* PARAMS    :
    '*      ByRef dsData As DataSet
    '*      strTableName As String
    '*      [strFields] - Optional param - Fields to get from the table
    '*                    Defaults to *
    '*      [strFilter] - Filter Criteria - Optional param
    '*                    Defaults to blank
    '*      [strSort] - Sort order of data - Optional param
    '*                  Defaults to blank
    '*      [strSortAlias] - used when sorting by fields with aliases  - Optional param
    '*                       Defaults to blank
    '*      [blWasError] - is used to determin if error occures - Optional param
    '*                     Defaults to False
    '*      [strErrMsg] - holds the error message if any - Optional param
    '*                    Defaults to blank
    '* RETURNS: TRUE/FALSE
    '* SP used : spr_Lookup - to get the dataset data
    '*----------------------------------------------------
    Public Function SetLimitedDataset(ByRef dsData As DataSet, _
        ByVal strTableName As String, _
        Optional ByVal strFields As String = "*", _
        Optional ByVal strFilter As String = "", _
        Optional ByVal strSort As String = "", _
        Optional ByVal strSortAlias As String = "", _
        Optional ByRef blWasError As Boolean = False, _
        Optional ByRef strErrMsg As String = "", _
        Optional ByVal blDistinct As Boolean = False, _
        Optional ByVal strDistField As String = "") As Boolean
        ' Same paging rules as SetLimitedReader, but each result is filled into a DataSet.
        ' With blDistinct and a non-blank strDistField the spr_Distinct_ procedures are used,
        ' and @IN_FIELD is passed to the count.
        Dim cmdQuery As SqlCommand
        Dim sdaQuery As SqlDataAdapter
        Dim strOrderByMain As String = Nothing
        Dim strOrderBySub As String = Nothing

        Dim clsUtility As clsUtility
        Dim i, intSort As Integer
        Dim arrSortField As Object
        On Error GoTo GetLimitedDataset_Error
        blWasError = False
        strErrMsg = "clsDBFunctions.SetLimitedDataset() failed."
        If Not OpenDBConnection() Then
            Return False 'give error message
        End If

        If Len(Trim(strSort)) = 0 Then
            strSort = "1"
            strSortAlias = "1"
        End If

        cmdQuery = New SqlCommand
        With cmdQuery
            If Pagesize = 0 Then Pagesize = 10
            If CurrentPage <= 0 Then CurrentPage = 1
            If Len(strSort) > 0 Then
                strOrderBySub = strSort
            Else
                strOrderBySub = ""
            End If
            If Len(Trim(strSortAlias)) = 0 Then strSortAlias = strOrderBySub
            'just in case if strSortAlias holds the sort field followed by the alias
            'then split it to sort a derived table
            intSort = InStr(1, strSortAlias, ",")
            If intSort > 0 Then
                arrSortField = Split(strSortAlias, ",")
                For i = 0 To UBound(arrSortField)
                    If InStr(1, arrSortField(i), " DESC") > 0 Then
                        arrSortField(i) = Replace(arrSortField(i), " DESC", " ASC")
                    ElseIf InStr(1, arrSortField(i), " ASC") > 0 Then
                        arrSortField(i) = Replace(arrSortField(i), " ASC", " DESC")
                    ElseIf Len(Trim(arrSortField(i))) > 0 Then
                        arrSortField(i) = arrSortField(i) & " DESC"
                    End If
                Next
                strOrderByMain = " ORDER BY " & Join(arrSortField, ",")
            ElseIf InStr(1, strSortAlias, " DESC") > 0 Then
                strOrderByMain = " ORDER BY " & Replace(strSortAlias, " DESC", " ASC")
            ElseIf InStr(1, strSortAlias, " ASC") > 0 Then
                strOrderByMain = " ORDER BY " & Replace(strSortAlias, " ASC", " DESC")
            ElseIf Len(Trim(strSortAlias)) > 0 Then
                strOrderByMain = " ORDER BY " & strSortAlias & " DESC"
            End If
            'append order by, as order by can be fields or numbers
            If Len(Trim(strOrderBySub)) > 0 Then
                strOrderBySub = " ORDER BY " & strOrderBySub
            End If
            If Len(Trim(strSortAlias)) > 0 Then
                strSortAlias = " ORDER BY " & strSortAlias
            End If
            .Connection = m_cnMP2
            If m_IsTransactionStarted Then .Transaction = SqlTrans

            If (blDistinct And Len(Trim(strDistField)) > 0) Then
                .CommandText = "spr_Distinct_LookupCount"
            Else
                .CommandText = "spr_LookupCount"
            End If
            .CommandType = CommandType.StoredProcedure
            clsUtility = New clsUtility()
            If (blDistinct And Len(Trim(strDistField)) > 0) Then
                If Not clsUtility.AddParameterToCommand(cmdQuery, "@IN_FIELD", strDistField, DbType.String, ParameterDirection.Input) Then
                    GoTo GetLimitedDataset_CleanUp
                End If
            End If
            If Not clsUtility.AddParameterToCommand(cmdQuery, "@IN_TABLE", strTableName, DbType.String, ParameterDirection.Input) Then
                GoTo GetLimitedDataset_CleanUp
            End If
            If Not clsUtility.AddParameterToCommand(cmdQuery, "@IN_CRITERIA", IIf(Len(strFilter) > 0, " WHERE " & strFilter, ""), DbType.String, ParameterDirection.Input) Then
                GoTo GetLimitedDataset_CleanUp
            End If
            sdaQuery = New SqlDataAdapter
            sdaQuery.SelectCommand = cmdQuery
            dsData = New DataSet
            ' The connection is already open, and Fill leaves an open connection open, so both
            ' procedures run on m_cnMP2.
            sdaQuery.Fill(dsData)
            ' A count with no rows exits through the cleanup label, returning True with dsData
            ' still holding the empty count result.
            If dsData.Tables(0).Rows.Count = 0 Then GoTo GetLimitedDataset_CleanUp
            m_lngTotalRec = dsData.Tables(0).Rows(0)("TOT")
            ' The count DataSet is dropped here; dsData is rebuilt from the page query below.
            dsData = Nothing
            .Parameters.Clear()

            Dim intMod As Integer = m_lngTotalRec Mod Pagesize
            PageCount = Int(m_lngTotalRec / Pagesize) + IIf(intMod > 0, 1, 0)
            If PageCount <= CurrentPage Then
                CurPagesize = IIf(intMod > 0, intMod, Pagesize)
                CurrentPage = PageCount
            Else
                CurPagesize = Pagesize
            End If
            If (blDistinct And Len(Trim(strDistField)) > 0) Then
                .CommandText = "spr_Distinct_Lookup"
            Else
                .CommandText = "spr_Lookup"
            End If
            .CommandType = CommandType.StoredProcedure

            clsUtility.AddParameterToCommand(cmdQuery, "@IN_TABLE", strTableName, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_FIELDS", strFields, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_ORDERBYSUB", strOrderBySub, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_ORDERBYMAIN1", strOrderByMain, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_ORDERBYMAIN2", strSortAlias, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_PAGESIZE", CurPagesize, DbType.Int32, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_MAXSIZE", Pagesize * CurrentPage, DbType.Int64, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_CRITERIA", IIf(Len(strFilter) > 0, " WHERE " & strFilter, ""), DbType.String, ParameterDirection.Input)
            sdaQuery.SelectCommand = cmdQuery
            dsData = New DataSet
            sdaQuery.Fill(dsData)
            .Parameters.Clear()
            cmdQuery = Nothing
            ' A page that comes back empty resets the page number, count and flags to zero.
            If dsData.Tables(0).Rows.Count > 0 Then
                IsFirst = CurrentPage > 1
                IsNext = CurrentPage < PageCount
                IsLast = CurrentPage < PageCount
                IsPrevious = CurrentPage > 1
            Else
                CurrentPage = 0
                PageCount = 0
                IsFirst = False
                IsNext = False
                IsLast = False
                IsPrevious = False
            End If
        End With
        strErrMsg = ""
        CloseDBConnection()
        Return True
GetLimitedDataset_CleanUp:

        CloseDBConnection()
        cmdQuery = Nothing
        sdaQuery = Nothing
        Return True
        '*----------------------------------------------------
        '* [Error Handling] on getting the dataset
        '*----------------------------------------------------
GetLimitedDataset_Error:
        CloseDBConnection()
        cmdQuery = Nothing
        sdaQuery = Nothing
        PageCount = 0
        CurrentPage = 0
        IsFirst = False
        IsNext = False
        IsLast = False
        IsPrevious = False
        blWasError = True
        Err.Raise(Err.Number, "clsDBFunctions", strErrMsg & vbNewLine & Err.Description)
        Resume
    End Function

    ''' <summary>
    ''' Runs SQLQuery and returns True when it gives at least one row. dvData is handed back
    ''' only when blReturnData is True, and is Nothing after an error.
    ''' </summary>
    Public Function DataExists(Optional ByRef dvData As DataView = Nothing, Optional ByVal blReturnData As Boolean = False) As Boolean
        Try
            If GetReadOnlyData(dvData, Nothing) Then
                If dvData.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            dvData = Nothing
            Throw New System.Exception(ex.Message)
        Finally
            If Not (blReturnData) Then
                dvData = Nothing
            End If
        End Try
    End Function


    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Save the data set to the database
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : 
    '*      ByRef dsData As DataSet - data set to save
    '*      strSQL As String - the SQL select statement
    '*  
    '* SP used : N/A - Dataset update is used to update the db
    '*----------------------------------------------------
    Public Function SaveUsingDataSet(ByRef dsData As DataSet, ByVal strSQL As String) As Boolean
        On Error GoTo SaveUsingDataSet_Error
        Dim sdaPages As SqlDataAdapter
        If Not OpenDBConnection() Then
            Return False 'give error message
        End If
        ' strSQL must be the SELECT the rows came from. SqlCommandBuilder derives INSERT,
        ' UPDATE and DELETE from it, which needs a single table with a primary key or unique
        ' column.
        sdaPages = New SqlDataAdapter(strSQL, m_cnMP2)

        '*
        '* Create the Command class for UPDATE
        '* This is not needed for fixed queries (IE ones with no params...)
        '*
        Dim cb As New SqlCommandBuilder(sdaPages)
        ' Update sends only rows marked Added, Modified or Deleted, and accepts their changes
        ' once they are saved.
        sdaPages.Update(dsData)
        CloseDBConnection()
        sdaPages = Nothing
        Return True

SaveUsingDataSet_Error:
        CloseDBConnection()
        sdaPages = Nothing
        ' On failure the caller keeps dsData with its unsaved changes, so the save can be tried
        ' again.
        Err.Raise(Err.Number, "SaveUsingDataSet", Err.Description)
        Resume
        Return False
    End Function

    ''' <summary>
    ''' While a transaction is started, m_cnMP2 stays open for CommitTransactions or RollBackTrans.
    ''' Otherwise errors are caught: control always reaches the last line, so m_cnMP2 ends as
    ''' Nothing either way. A connection that is not Open is dropped without Close or Dispose. No
    ''' result is assigned, so the function yields False.
    ''' </summary>
    Public Function CloseDBConnection() As Boolean
        If m_IsTransactionStarted Then Exit Function
        ' Try rather than On Error: a procedure with On Error clears Err on entry, and the error
        ' handlers that call this before Err.Raise(Err.Number, ...) need the caller's error kept.
        Try
            If m_cnMP2 Is Nothing = False Then
                If (m_cnMP2.State = ConnectionState.Open) Then
                    m_cnMP2.Close()
                    m_cnMP2.Dispose()
                End If
            End If
        Catch
        End Try
        m_cnMP2 = Nothing
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Determins if data in the database based on the select
    '* statement specified in SQLQuery
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : N/A
    '*----------------------------------------------------

    Public Function DataCountMoreThanZero() As Boolean
        ' Expects SQLQuery to give a number in the first column of its first row. No rows
        ' gives False.
        Dim dvData As DataView = Nothing
        On Error GoTo DataExists_Error
        If Not GetReadOnlyData(dvData) Then
            Return False 'give error message
        Else
            If dvData.Count > 0 Then
                If dvData(0).Item(0) > 0 Then
                    Return True
                End If
            Else
                Return False
            End If
        End If
        dvData = Nothing
        Return False
DataExists_Error:
        dvData = Nothing
        Err.Raise(Err.Number, "DataExists", Err.Description)
        Resume
        Return False
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* Get the data from the pages table
    '* PARAMS    :
    '*   ByRef dstData As DataSet
    '*   strSQL As String
    '*   strTable As String
    '*   [blDistinct] - Distinct retrun of data 
    '*                 ( default false - takes a flag to indicate eitheir to get distinct data or not)
    '*   [strDistField] - Field name where distinct option shoul be used
    '*                      ( if blDistinct is True then field name is required to pass)
    '*   [blnHasSubquery] - the SQL statement holds a subquery
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* SP used : spr_LookupCount - Return Count of total records
    '*----------------------------------------------------
    Public Function GetPagedDataset( _
        ByRef dstData As DataSet, _
        ByVal strSQL As String, _
        ByVal strTable As String, _
        Optional ByVal blDistinct As Boolean = False, _
        Optional ByVal strDistField As String = "", _
        Optional ByVal blnHasSubquery As Boolean = False) As Boolean
        ' Pages an arbitrary SELECT. The total comes from a count procedure run on parts of
        ' strSQL, then strSQL itself is run and only the rows of CurrentPage are kept in table
        ' strTable. The connection is closed on every exit.
        Dim blCleanExit As Boolean
        Dim intMod As Integer
        Dim cmdQuery As New SqlCommand()
        Dim sdaQuery As New SqlDataAdapter()
        Dim clsUtility As clsUtility
        Dim strFromClause As String
        Dim strWhereClause As String
        Dim aryParts As New Object()
        Try
            clsUtility = New clsUtility()
            ' aryParts(1) is passed as @IN_TABLE and aryParts(2) as @IN_CRITERIA.
            ' blnHasSubquery is passed through to the split.
            clsUtility.GetSQLParts(strSQL, aryParts, clsUtility.SQLPARTS.enmAll, blnHasSubquery)
            strFromClause = aryParts(1)
            strWhereClause = aryParts(2)

            OpenDBConnection()
            cmdQuery.Connection = m_cnMP2
            If m_IsTransactionStarted Then cmdQuery.Transaction = SqlTrans
            ' Here any size of 0 or less defaults to 10.
            If Pagesize <= 0 Then Pagesize = 10
            If CurrentPage <= 0 Then CurrentPage = 1

            If (blDistinct And Len(Trim(strDistField)) > 0) Then
                cmdQuery.CommandText = "spr_Distinct_LookupCount"
            Else
                cmdQuery.CommandText = "spr_LookupCount"
            End If
            cmdQuery.CommandType = CommandType.StoredProcedure
            If (blDistinct And Len(Trim(strDistField)) > 0) Then
                clsUtility.AddParameterToCommand(cmdQuery, "@IN_FIELD", strDistField, DbType.String, ParameterDirection.Input)
            End If
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_TABLE", strFromClause, DbType.String, ParameterDirection.Input)
            clsUtility.AddParameterToCommand(cmdQuery, "@IN_CRITERIA", IIf(Len(strWhereClause) > 0, " WHERE " & strWhereClause, ""), DbType.String, ParameterDirection.Input)
            sdaQuery.SelectCommand = cmdQuery
            dstData = New DataSet
            sdaQuery.Fill(dstData, strTable)
            ' A zero total leaves dstData holding the count table and the paging state
            ' untouched, and the method still returns True.
            If dstData.Tables(strTable).Rows.Count > 0 Then
                ' Val turns a non-numeric TOT into 0.
                m_lngTotalRec = Val(dstData.Tables(strTable).Rows(0)("TOT"))
                cmdQuery.Parameters.Clear()
                intMod = m_lngTotalRec Mod Pagesize
                PageCount = Int(m_lngTotalRec / Pagesize) + IIf(intMod > 0, 1, 0)
                ' Unlike the SetLimited methods, an out-of-range page is not clamped to the
                ' last page. Only an exact match with PageCount gets the short remainder size.
                ' A page past the end falls back to page 1 with a full page size.
                If PageCount = CurrentPage Then
                    CurPagesize = IIf(intMod > 0, intMod, Pagesize)
                Else
                    CurPagesize = Pagesize
                End If
                If CurrentPage > PageCount Or CurrentPage = 0 Then CurrentPage = 1

                'get the data for the current page
                Dim lngRecordStart As Long
                ' This is the zero-based start row: page 3 with Pagesize 10 starts at 20. With
                ' 23 records that last page reads 3 rows.
                lngRecordStart = (Pagesize * CurrentPage) - Pagesize
                cmdQuery.CommandText = strSQL
                cmdQuery.CommandType = CommandType.Text
                sdaQuery.SelectCommand = cmdQuery
                dstData.Dispose()
                dstData = Nothing
                dstData = New DataSet
                ' This Fill overload runs the whole of strSQL and skips the first
                ' lngRecordStart rows on the client side, so the work grows with the page
                ' number.
                sdaQuery.Fill(dstData, lngRecordStart, CurPagesize, strTable)
                If dstData.Tables(strTable).Rows.Count > 0 Then
                    IsFirst = CurrentPage > 1
                    IsNext = CurrentPage < PageCount
                    IsLast = CurrentPage < PageCount
                    IsPrevious = CurrentPage > 1
                Else
                    CurrentPage = 0
                    PageCount = 0
                    IsFirst = False
                    IsNext = False
                    IsLast = False
                    IsPrevious = False
                End If
            End If
            blCleanExit = True
            Return True
        Catch ex As Exception
            blCleanExit = False
            Throw New Exception(ex.Message & " Source = " & ex.Source)
        Finally
            ' Paging state and dstData are reset only when an exception escaped. The command,
            ' adapter and connection are released on every path.
            If Not blCleanExit Then
                PageCount = 0
                CurrentPage = 0
                IsFirst = False
                IsNext = False
                IsLast = False
                IsPrevious = False
                If Not dstData Is Nothing Then dstData.Dispose()
                dstData = Nothing
            End If
            If Not clsUtility Is Nothing Then
                clsUtility = Nothing
            End If
            If Not cmdQuery Is Nothing Then cmdQuery.Dispose()
            cmdQuery = Nothing
            If Not sdaQuery Is Nothing Then sdaQuery.Dispose()
            sdaQuery = Nothing
            CloseDBConnection()
        End Try
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '*  Get the latest record before the current date
    '* PARAMS    :
    '*           ByVal strMaxDate As String
    '* SP used : spr_CurrentPrice - to get the data
    '*----------------------------------------------------
    Public Sub GetLatestPrice(ByVal strMaxDate As String)
        Dim clsUtility As New clsUtility
        Dim cmdQuery As SqlCommand
        On Error GoTo GetLatestPrice_Error
        If Not OpenDBConnection() Then
            Exit Sub 'give error message
        Else
            cmdQuery = New SqlCommand()
            With cmdQuery
                .CommandText = "spr_CurrentPrice"
                .CommandType = CommandType.StoredProcedure
                .Connection = m_cnMP2
                ' strMaxDate is sent as DbType.DateTime, so it must convert to a date. If the
                ' parameter cannot be added, the procedure is skipped with no error.
                If Not clsUtility.AddParameterToCommand(cmdQuery, _
                                 "@dtm_LatestDate", strMaxDate, DbType.DateTime, ParameterDirection.Input) Then
                    GoTo GetLatestPrice_WrapUp
                End If
                ' The procedure is run only for its effect; any rows it returns are discarded.
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With
        End If
GetLatestPrice_WrapUp:
        CloseDBConnection()
        cmdQuery = Nothing
        Exit Sub
GetLatestPrice_Error:
        CloseDBConnection()
        cmdQuery = Nothing
        Err.Raise(Err.Number, "GetLatestPrice", Err.Description)
        Resume
    End Sub

    '*-------------------------------------------------------------------------
    '* DESCRIPTION:
    '* This function is used execute a scalar operation on the database
    '* RETURNS   : value    if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : ByVal strSQL As String, - the SQL statement
    '*             ByVal cmdRead As SqlCommand = Nothing - optional SqlCommand object
    '*-------------------------------------------------------------------------
    Public Function ExecuteScalar(ByVal strSQL As String, Optional ByVal cmdRead As SqlCommand = Nothing) As Object
        ' Empty SQL is rejected before any connection is opened.
        If Len(strSQL) = 0 Then
            Throw New Exception("strSQL is empty string.")
        End If
        Dim objValue As Object = Nothing
        Try
            If OpenDBConnection() Then
                If cmdRead Is Nothing Then
                    cmdRead = New SqlCommand()
                End If
                cmdRead.CommandText = strSQL
                cmdRead.Connection = m_cnMP2
                If m_IsTransactionStarted Then cmdRead.Transaction = SqlTrans
                ' ExecuteScalar yields Nothing when there are no rows and DBNull.Value when
                ' the first value is NULL; callers must handle both.
                objValue = cmdRead.ExecuteScalar()
            End If
        Catch sqlServerEx As SqlException
            ' Both handlers wrap the error in a plain Exception with its source appended. The
            ' connection is closed either way.
            Throw New Exception(sqlServerEx.Message & " Source = " & sqlServerEx.Source)
        Catch ex As Exception
            Throw New Exception(ex.Message & " Source = " & ex.Source)
        Finally
            CloseDBConnection()
            cmdRead = Nothing
        End Try
        Return objValue
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* To fill the select box
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : 
    '* ByRef cboCombo As WebControls.DropDownList, _
    '* ByVal strQuery As String, _
    '* ByVal strTextField As String, _
    '* Optional ByVal strValueField As String = "", _
    '* Optional ByVal blInsertBlank As Boolean = False, _
    '* Optional ByVal strFilter As String = "", _
    '* Optional ByVal strSort As String = "", _
    '* Optional ByVal strBlankItemCaption As String = "", _
    '* Optional ByVal strDataBase As String = ""
    '*  
    '* SP used : N/A
    '*----------------------------------------------------
    Public Function FillCombo(ByRef cboCombo As Object, _
        ByVal strQuery As String, _
        ByVal strTextField As String, _
        Optional ByVal strValueField As String = "", _
        Optional ByVal blInsertBlank As Boolean = False, _
        Optional ByVal strFilter As String = "", _
        Optional ByVal strSort As String = "", _
        Optional ByVal strBlankItemCaption As String = "", _
        Optional ByVal strDataBase As String = "") As Boolean

        ' cboCombo is late bound, so any control with Items, DataTextField, DataValueField,
        ' DataSource, DataBind and Enabled will do. The items are cleared before the query
        ' runs, so a failure leaves the list empty.
        Dim dvRead As New DataView
        On Error GoTo FillCombo_Error
        'clearing the control
        cboCombo.Items.Clear()
        Dim db As clsDBFunctions
        'creating instance 
        If strDataBase <> "" Then
            ' A separate instance runs the query, so this object's SQLQuery and connection are
            ' left alone. Both branches are the same; strDataBase does not change the
            ' connection.
            db = New clsDBFunctions()
        Else
            db = New clsDBFunctions()
        End If
        'adding filters
        If Trim(strFilter) <> "" Then
            ' This is a case-insensitive search for " WHERE " anywhere in strQuery, a subquery
            ' included. "SELECT a FROM t WHERE b=1" with filter "c=2" gives "... WHERE b=1 AND
            ' c=2". The filter goes at the very end of strQuery, so strQuery must end in its
            ' FROM or WHERE part.
            If InStr(strQuery, " WHERE ", CompareMethod.Text) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery + strFilter
        End If
        'adding sorting conditions
        If Trim(strSort) <> "" Then
            ' An existing ORDER BY gets strSort as extra columns after a comma; otherwise a
            ' new ORDER BY is added.
            If InStr(strQuery, " ORDER BY", CompareMethod.Text) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery + strSort
        End If

        With db
            .SQLQuery = strQuery
            'getting the data and binding it
            If Not .GetReadOnlyData(dvRead, Nothing) Then
                GoTo EndSub
            Else
                cboCombo.DataTextField = strTextField
                cboCombo.DataValueField = strValueField
                cboCombo.DataSource = dvRead
                cboCombo.DataBind()
                ' A list with exactly one item is disabled. The check runs before the blank
                ' item is added, so one row plus a blank entry stays disabled.
                If cboCombo.Items.Count = 1 Then
                    cboCombo.Enabled = False
                Else
                    cboCombo.Enabled = True
                End If
            End If
            'starting the blank fields
            If blInsertBlank Then
                If strBlankItemCaption <> "" Then
                    ' The blank entry's value is a single space, not an empty string, so trim
                    ' the selected value before testing it for blank.
                    cboCombo.Items.Insert(0, New System.Web.UI.WebControls.ListItem(strBlankItemCaption, " "))
                Else
                    cboCombo.Items.Insert(0, New System.Web.UI.WebControls.ListItem("", " "))
                End If
            End If
            .CloseDBConnection()
            Return True
        End With
EndSub:
        db = Nothing
        dvRead = Nothing
        Return False

FillCombo_Error:
        db = Nothing
        dvRead = Nothing
        Err.Raise(Err.Number, "FillCombo", Err.Description)
        Resume EndSub
        Resume
        Return False
    End Function

    '*----------------------------------------------------
    '* DESCRIPTION:
    '* To fill the select box
    '*  Over load for BTDB database
    '* RETURNS   : TRUE     if successful
    '*           : E_FAIL   otherwise
    '* PARAMS    : 
    '* ByRef cboCombo As WebControls.DropDownList, _
    '* ByVal strQuery As String, _
    '* ByVal strTextField As String, _
    '* Optional ByVal strValueField As String = "", _
    '* Optional ByVal blInsertBlank As Boolean = False, _
    '* Optional ByVal strFilter As String = "", _
    '* Optional ByVal strSort As String = "", _
    '* Optional ByVal strBlankItemCaption As String = ""
    '*  
    '* SP used : N/A
    '*----------------------------------------------------
    Public Function FillComboBTDB(ByRef cboCombo As Object, _
        ByVal strQuery As String, _
        ByVal strTextField As String, _
        Optional ByVal strValueField As String = "", _
        Optional ByVal blInsertBlank As Boolean = False, _
        Optional ByVal strFilter As String = "", _
        Optional ByVal strSort As String = "", _
        Optional ByVal strBlankItemCaption As String = "") As Boolean

        Dim dvRead As New DataView
        On Error GoTo FillCombo_Error
        'clearing the control
        cboCombo.Items.Clear()
        ' The "SYRIVO" argument goes to the overload constructor, which ignores it, so this
        ' reads the same ConnectionString entry as FillCombo.
        Dim db As clsDBFunctions
        'creating instance 
        db = New clsDBFunctions("SYRIVO")
        'adding filters
        If Trim(strFilter) <> "" Then
            If InStr(strQuery, " WHERE ", CompareMethod.Text) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery + strFilter
        End If
        'adding sorting conditions
        If Trim(strSort) <> "" Then
            If InStr(strQuery, " ORDER BY", CompareMethod.Text) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery + strSort
        End If

        With db
            .SQLQuery = strQuery
            'getting the data and binding it
            If Not .GetReadOnlyData(dvRead, Nothing) Then
                GoTo EndSub
            Else
                cboCombo.DataTextField = strTextField
                cboCombo.DataValueField = strValueField
                cboCombo.DataSource = dvRead
                cboCombo.DataBind()
                ' Unlike FillCombo, a single item leaves Enabled as it was; two or more items
                ' enable the list.
                If cboCombo.Items.Count = 1 Then
                Else
                    cboCombo.Enabled = True
                End If
            End If
            'starting the blank fields
            If blInsertBlank Then
                If strBlankItemCaption <> "" Then
                    cboCombo.Items.Insert(0, New System.Web.UI.WebControls.ListItem(strBlankItemCaption, " "))
                Else
                    cboCombo.Items.Insert(0, New System.Web.UI.WebControls.ListItem("", " "))
                End If
            End If
            .CloseDBConnection()
            Return True
        End With
EndSub:
        db = Nothing
        dvRead = Nothing
        Return False

FillCombo_Error:
        db = Nothing
        dvRead = Nothing
        Err.Raise(Err.Number, "FillCombo", Err.Description)
        Resume EndSub
        Resume
        Return False
    End Function

End Class
