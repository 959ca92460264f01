Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Net
Imports System.Net.Mail
Imports System.Net.IPAddress
Imports System.Net.IPEndPoint
Imports System.Net.Sockets
Imports System.Net.Sockets.Socket
Imports System.Net.Sockets.TcpClient
Imports System.IO


''' <summary>
''' Container that groups the helper classes _Sql, _Email, _Files and _EventLog as nested public
''' classes. It holds no state of its own, so callers create an instance of the nested class they
''' need, for example New Library._Sql. _Sql, _Email and _Files each keep their own IsError and
''' ErrorMessage pair. Their methods reset the pair at the start of a call and fill it when they
''' catch an exception, so most failures come back as a result value rather than as a thrown
''' exception.
''' </summary>
Public Class Library


    ''' <summary>
    ''' Wraps SQL Server access. The methods that run commands each create a new SqlConnection, open
    ''' it through OpenConnection, run one command, and close or dispose that connection before
    ''' returning. No connection is held between calls, so one instance can be reused for many
    ''' calls. Failures come back as -1 or Nothing, with IsError set and ErrorMessage holding the
    ''' exception text. The dataset and field readers also update RecordCount. Table names, field
    ''' lists and WHERE text are joined into the SQL text as given. Values go through SqlParameters
    ''' in the update methods and in stored procedure calls.
    ''' </summary>
    Public Class _Sql

        '**************************************************************
        '** Class......: _Sql
        '** Purpose....: Class for sql server functions
        '**************************************************************
        '** Variable Declarations
        '**************************************************************
        Private bIsErrorSql As Boolean          'if a class error has occured
        ''' <summary>
        ''' Text of the last caught exception, or empty after ClearError; read through ErrorMessage.
        ''' </summary>
        Private sErrorMessageSql As String      'class error message
        ''' <summary>
        ''' Row count set by GetField, ReturnDataset and ReturnDatasetFromSP. It holds the number of
        ''' rows in the first result table, -1 after a failure in the two dataset methods, and 0
        ''' when GetField finds nothing or fails. Other methods leave it unchanged, so after them it
        ''' still holds the value from an earlier call.
        ''' </summary>
        Private lRecordCount As Long            'record count for datasets
        Private sSqlServerConnection As String  'connection string
        '**************************************************************
        '** Enumerations
        Public Enum __SortOrder As Byte
            ''' <summary>
            ''' FillDatasetFromTextFile turns Ascending into ASC and any other value, Descending
            ''' included, into DESC.
            ''' </summary>
            Ascending = 1
            Descending = 2
        End Enum
        ''' <summary>
        ''' Describes one input parameter for ExecuteSql, ExecuteSqlWithReturn and
        ''' ReturnDatasetFromSP. Each array element becomes a SqlParameter with this name, SqlDbType
        ''' and value, added in array order with direction Input. The name is passed to SqlClient
        ''' unchanged, so it must match the parameter name the procedure declares.
        ''' </summary>
        Public Structure StoredProcedureParameters
            Public spName As String
            Public spType As SqlDbType
            Public spValue As Object
        End Structure
        '**************************************************************
        '** Properties
        '**************************************************************
        Public Property IsError() As Boolean
            Get
                Return bIsErrorSql
            End Get
            Set(ByVal Value As Boolean)
                bIsErrorSql = Value
            End Set
        End Property
        Public Property ErrorMessage() As String
            Get
                Return sErrorMessageSql
            End Get
            Set(ByVal Value As String)
                sErrorMessageSql = Value
            End Set
        End Property
        Public Property RecordCount() As Long
            Get
                Return lRecordCount
            End Get
            Set(ByVal Value As Long)
                lRecordCount = Value
            End Set
        End Property
        Public Property ServerConnection() As String
            Get
                Return sSqlServerConnection
            End Get
            Set(ByVal Value As String)
                sSqlServerConnection = Value
            End Set
        End Property
        '**************************************************************
        '** Sub-Routines
        '**************************************************************
        Private Function ClearError()
            'clear the error variables
            bIsErrorSql = False
            sErrorMessageSql = ""
        End Function
        ''' <summary>
        ''' Together with ClearError this sets the error pair from inside the class. Every public
        ''' method of _Sql calls ClearError first, so IsError describes the most recent call only. A
        ''' caller must read it before making the next call on the same instance.
        ''' </summary>
        Private Function SetError(ByVal pErrorMessage As String)
            'set the error variables
            bIsErrorSql = True
            sErrorMessageSql = pErrorMessage
        End Function
        ''' <summary>
        ''' Opens pSqlConnection with the SQLConnStr app setting and returns True on success. The
        ''' string is split on the first delimiter it contains, checked in the order comma,
        ''' semicolon, hash, pipe, tilde, and must give at least three pieces. This is only a shape
        ''' check: the connection receives the unsplit string. Any failure, such as a refused login,
        ''' returns False with the message stored through SetError. The calling methods rely on that
        ''' result to skip their work.
        ''' </summary>
        Private Function OpenConnection(ByRef pSqlConnection As SqlConnection) As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: OpenConnection
            '** Purpose.......: Opens a sql server connection
            '** Parameters....: pSqlConnection(ByRef) = connection object
            '** Variables....:
            '** Returns......: (T) if opened successfully, (F) otherwise
            '************************************************************************************************************************************************
            'Declarations
            'Variables
            Dim aTemp() As String       'array to store tokenized connection string
            Dim bReturn As Boolean      'return code
            Dim iTemp As Byte           'integer for counter
            Dim sConnName As String     'connection string from the config file
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()
            ' AppSettings returns Nothing when the key is absent. The Length test below then
            ' throws, and the general Catch turns that into False with the exception text in
            ' ErrorMessage.
            sConnName = ConfigurationManager.AppSettings().Item("SQLConnStr")
            bReturn = False

            Try
                'Test if connection is specified
                If sConnName.Length = 0 Then
                    Throw New Exception("No connection string specified")
                End If

                'Fill the connection string
                If InStr(1, sConnName, ",") > 0 Then
                    ' Only the first character found in this order is used. For example,
                    ' Server=db1;Database=Sales;Integrated Security=True contains no comma, so it
                    ' is split on semicolons into three pieces and passes the check below.
                    aTemp = Split(sConnName, ",")
                ElseIf InStr(1, sConnName, ";") > 0 Then
                    aTemp = Split(sConnName, ";")
                ElseIf InStr(1, sConnName, "#") > 0 Then
                    aTemp = Split(sConnName, "#")
                ElseIf InStr(1, sConnName, "|") > 0 Then
                    aTemp = Split(sConnName, "|")
                ElseIf InStr(1, sConnName, "~") > 0 Then
                    aTemp = Split(sConnName, "~")
                End If

                'Make sure the connection string was built correctly
                iTemp = aTemp.Length
                ' Fewer than three pieces, such as a string with a single semicolon giving two,
                ' leaves bReturn False and raises Invalid connection string.
                If iTemp >= 3 Then
                    bReturn = True
                End If
                If bReturn = False Then
                    Throw New Exception("Invalid connection string")
                End If

                'Open the connection
                If pSqlConnection.State = ConnectionState.Closed Then
                    ' Only a closed connection is given the string and opened, so a connection
                    ' that is already open is left as it is. The callers in this class each pass a
                    ' newly created SqlConnection, which starts closed.
                    pSqlConnection.ConnectionString = sConnName
                    pSqlConnection.Open()
                End If

                'Return
                Return True

            Catch ex As SqlException
                ' SqlException and other exceptions are handled the same way: the message is
                ' stored through SetError and False is returned, never rethrown.
                SetError(ex.Message)
                Return False
            Catch ex As Exception
                SetError(ex.Message)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Deletes rows from pTable and returns the count reported by ExecuteNonQuery, or -1 when
        ''' the connection cannot be opened or the command fails. pTable and pWhere are inserted
        ''' into the SQL text as written, so pWhere must be a complete condition such as Id = 5,
        ''' without the WHERE keyword. pTimeout is in seconds and becomes the CommandTimeout.
        ''' </summary>
        Public Function DeleteRecords(ByVal pTable As String, Optional ByVal pWhere As String = "", Optional ByVal pTimeout As Long = 120) As Long
            '************************************************************************************************************************************************
            '** Subroutine....: DeleteRecord
            '** Purpose.......: Delete row(s) from a sql server database
            '** Parameters....: pTable(I) = table to be deleted
            '**               : pWhere(I) (Opt) = where statement
            '**             : pTimeout(I) (Opt) = timeout
            '** Variables....:
            '** Returns......: returns the nubmer of rows deleted or -1 if error
            '************************************************************************************************************************************************
            'Declarations
            Dim bOpen As Boolean            'if connection was successfully opened
            Dim lReturn As Long             'return value
            Dim lCount As Long              'count of records updated
            Dim sSql As String              'sql statement
            Dim cmd As New SqlCommand       'sql command
            Dim cnn As New SqlConnection()  'sql connection
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()
            lCount = 0

            'Open connection
            bOpen = OpenConnection(cnn)
            If bOpen = True Then
                Try

                    'Open the database
                    sSql = "DELETE FROM " & pTable
                    ' With an empty pWhere no WHERE clause is added and every row of the table is
                    ' deleted. pWhere must not be Nothing, because its Length is read here.
                    If pWhere.Length > 0 Then
                        sSql &= " WHERE " & pWhere
                    End If
                    cmd.CommandTimeout = pTimeout
                    cmd.CommandText = sSql
                    cmd.Connection = cnn
                    ' ExecuteNonQuery returns the number of rows removed by the DELETE, for
                    ' example 3 when three rows match the condition.
                    lCount = cmd.ExecuteNonQuery

                    'Return
                    lReturn = lCount
                    Return lReturn
                Catch ex As SqlException
                    SetError(ex.Message)
                    lReturn = -1
                    Return lReturn
                Catch ex As Exception
                    SetError(ex.Message)
                    lReturn = -1
                    Return lReturn
                Finally
                    ' The Finally runs after the Return in the Try or Catch has fixed the result,
                    ' so closing and disposing here does not change what the caller receives. Each
                    ' dispose sits in its own empty Try, so a failure in one cleanup step does not
                    ' stop the next.
                    cnn.Close()
                    Try
                        cnn.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        cmd.Connection.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    cnn = Nothing
                    cmd = Nothing
                End Try
            End If
            ' This block runs only when OpenConnection returned False, since every path through
            ' the Try above returns. It releases the unopened connection and returns -1. The
            ' reason is already in ErrorMessage, set by OpenConnection.
            cnn.Close()
            Try
                cnn.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                cmd.Connection.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cnn = Nothing
            cmd = Nothing
            Return -1
        End Function
        ''' <summary>
        ''' Runs a statement or stored procedure that returns no rows and gives back the
        ''' ExecuteNonQuery count, or -1 on failure. pCommandType is honoured only when pParameters
        ''' is Nothing; passing any parameter array forces StoredProcedure. A procedure that sets
        ''' NOCOUNT on also makes ExecuteNonQuery report -1, the same as the error value, so check
        ''' IsError to tell them apart.
        ''' </summary>
        Public Function ExecuteSql(ByVal pSqlStatement As String, Optional ByVal pParameters() As StoredProcedureParameters = Nothing, Optional ByVal pCommandType As CommandType = CommandType.Text, Optional ByVal pTimeout As Long = 120) As Long
            '************************************************************************************************************************************************
            '** Function......: ExecuteSql
            '** Purpose.......: executes sql statement
            '** Parameters....: pSqlStatement(I) = sql statement (insert, update, delete)
            '**               : pParameters(I) (Opt) = paramaters if used as a stored procedure
            '**               : pCommandType(I) (Opt) = command type (text, stored procedure)
            '**             : pTimeout(I) (Opt) = timeout
            '** Variables....:
            '** Returns......: number of rows affected, -1 if error
            '************************************************************************************************************************************************
            'Declarations
            'Variables
            Dim bOpen As Boolean                'if connection was successfully opened
            Dim lReturn As Long                 'return value
            Dim cmd As New SqlCommand           'sql command
            Dim cnn As New SqlConnection()      'sql connection
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()

            'Open connection
            bOpen = OpenConnection(cnn)

            If bOpen = True Then

                'Create a command
                Try
                    cmd.CommandText = pSqlStatement
                    cmd.Connection = cnn
                    If pParameters Is Nothing Then
                        cmd.CommandType = pCommandType
                    Else
                        cmd.CommandType = CommandType.StoredProcedure
                    End If
                    cmd.CommandTimeout = pTimeout

                    'Add parameters if used
                    If pParameters Is Nothing = False Then
                        Dim oParameter As SqlParameter
                        ' Arrays built in .NET start at 0, so the loop walks every element in
                        ' order. An empty array has UBound -1 and adds no parameters, yet it still
                        ' forced StoredProcedure above.
                        For i As Integer = LBound(pParameters) To UBound(pParameters)
                            oParameter = New SqlParameter
                            oParameter.SqlDbType = pParameters(i).spType
                            oParameter.Value = pParameters(i).spValue
                            oParameter.Direction = ParameterDirection.Input
                            oParameter.ParameterName = pParameters(i).spName
                            cmd.Parameters.Add(oParameter)
                        Next
                        oParameter = Nothing
                    End If

                    'Execute
                    lReturn = cmd.ExecuteNonQuery

                    'Return
                    Return lReturn
                Catch ex As SqlException
                    ' On failure the result is -1 and ErrorMessage holds the SqlClient text. No
                    ' partial count is returned.
                    SetError(ex.Message)
                    Return -1
                Catch ex As Exception
                    SetError(ex.Message)
                    Return -1
                Finally
                    cnn.Close()
                    Try
                        cnn.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        cmd.Connection.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    cnn = Nothing
                    cmd = Nothing
                End Try
            End If
            cnn.Close()
            Try
                cnn.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                cmd.Connection.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cnn = Nothing
            cmd = Nothing
            Return -1
        End Function
        ''' <summary>
        ''' Runs the command like ExecuteSql, but returns the integer RETURN value of a stored
        ''' procedure instead of a row count. Any result sets the procedure produces are opened and
        ''' discarded. On failure it returns -1, which a procedure could also return, so IsError is
        ''' the dependable failure signal. As in ExecuteSql, any parameter array forces
        ''' StoredProcedure.
        ''' </summary>
        Public Function ExecuteSqlWithReturn(ByVal pSqlStatement As String, Optional ByVal pParameters() As StoredProcedureParameters = Nothing, Optional ByVal pCommandType As CommandType = CommandType.Text, Optional ByVal pTimeout As Long = 120) As Object
            '************************************************************************************************************************************************
            '** Function......: ExecuteSqlWithReturn
            '** Purpose.......: executes sql statement
            '** Parameters....: pSqlStatement(I) = sql statement (insert, update, delete)
            '**               : pParameters(I) (Opt) = paramaters if used as a stored procedure
            '**               : pCommandType(I) (Opt) = command type (text, stored procedure)
            '**             : pTimeout(I) (Opt) = timeout
            '** Variables....:
            '** Returns......: @ RETURN_VALUE number, -1 if error
            '************************************************************************************************************************************************
            'Declarations
            'Variables
            Dim bOpen As Boolean                'if connection was successfully opened
            Dim oReturn As Object               'return value
            Dim cmd As New SqlCommand           'sql command
            Dim cnn As New SqlConnection()      'sql connection
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()

            'Open connection
            bOpen = OpenConnection(cnn)

            If bOpen = True Then

                'Create a command
                Try
                    cmd.CommandText = pSqlStatement
                    cmd.Connection = cnn
                    If pParameters Is Nothing Then
                        cmd.CommandType = pCommandType
                    Else
                        cmd.CommandType = CommandType.StoredProcedure
                    End If
                    cmd.CommandTimeout = pTimeout

                    'Add parameters if used
                    Dim oParameter As SqlParameter
                    If pParameters Is Nothing = False Then
                        For i As Integer = LBound(pParameters) To UBound(pParameters)
                            oParameter = New SqlParameter
                            oParameter.SqlDbType = pParameters(i).spType
                            oParameter.Value = pParameters(i).spValue
                            oParameter.Direction = ParameterDirection.Input
                            oParameter.ParameterName = pParameters(i).spName
                            cmd.Parameters.Add(oParameter)
                        Next
                    End If
                    ' A ReturnValue parameter is added after the caller's input parameters under
                    ' the name rC, and it is read back by that name after execution. SqlClient
                    ' binds a ReturnValue parameter to the procedure's return status whatever its
                    ' name. A caller parameter also named rC would come first in the collection
                    ' and be found by the lookup instead.
                    oParameter = New SqlParameter
                    oParameter.SqlDbType = SqlDbType.Int
                    oParameter.Direction = ParameterDirection.ReturnValue
                    oParameter.ParameterName = "rC"
                    cmd.Parameters.Add(oParameter)
                    oParameter = Nothing

                    'Execute (the return value is available once the reader is closed)
                    cmd.ExecuteReader().Close()

                    'Determine the return value
                    oReturn = cmd.Parameters("rC").Value

                    'Return
                    Return oReturn
                Catch ex As SqlException
                    ' Both Catch branches return the Integer -1 boxed as the Object result, with
                    ' the message left in ErrorMessage.
                    SetError(ex.Message)
                    Return -1
                Catch ex As Exception
                    SetError(ex.Message)
                    Return -1
                Finally
                    cnn.Close()
                    Try
                        cnn.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        cmd.Connection.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    cnn = Nothing
                    cmd = Nothing
                End Try
            End If
            cnn.Close()
            Try
                cnn.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                cmd.Connection.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cnn = Nothing
            cmd = Nothing
            Return -1
        End Function
        ''' <summary>
        ''' Turns the first table of pDataset into one string per row, joining each row's trimmed
        ''' column values with the first character of pSeparator; DBNull values become empty
        ''' strings. pArray is resized as rows are added and set to Nothing on any failure. For a
        ''' row holding 7, ' Ann ' and DBNull with the default comma, the element is 7,Ann, with an
        ''' empty last field.
        ''' </summary>
        Public Function FillArrayWithDataset(ByVal pDataset As DataSet, ByRef pArray As String(), Optional ByVal pSeparator As String = ",") As Boolean
            '************************************************************************************************************************************************
            '** Function......: FillArrayWithDataset
            '** Purpose.......: fills an array with a dataset
            '** Parameters....: pDataset(I) = dataset
            '**               : pArray(IO) = array (passed by referece)
            '**               : pSeparator(I) (Opt) = separator
            '** Variables....:
            '** Returns......: @ True/False
            '************************************************************************************************************************************************
            'Declarations
            Dim iRows As Long               'number of rows
            Dim dtRow As DataRow            'data row
            Dim sTemp As String             'temp string

            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()
            Try

                'Loop through the dataset and add records
                iRows = -1
                ' A separator made only of spaces trims to empty and is rejected, so a space
                ' cannot serve as the separator.
                pSeparator = pSeparator.Trim
                If pSeparator.ToString.Length = 0 Then
                    pArray = Nothing
                    Throw New Exception("Invalid separator")
                End If
                ' Keeping a single character matters because the Mid call after the column loop
                ' removes exactly one trailing character from each row string.
                pSeparator = pSeparator.Substring(0, 1)
                For Each dtRow In pDataset.Tables(0).Rows
                    iRows += 1
                    ' ReDim Preserve copies the array on each row, growing it one slot at a time.
                    ' The first ReDim cuts any longer array the caller passed down to one element,
                    ' so pArray ends with exactly one element per row. A table with no rows leaves
                    ' pArray as the caller passed it and still returns True.
                    ReDim Preserve pArray(iRows)
                    sTemp = ""
                    For iCol As Byte = 0 To (pDataset.Tables(0).Columns.Count) - 1
                        ' If() substitutes the empty string for DBNull so that Trim always
                        ' receives a value. Other values are converted to text by Trim, so numbers
                        ' and dates appear in their default string form for the current culture.
                        sTemp &= Trim(If(IsDBNull(dtRow(iCol)), "", dtRow(iCol))) & pSeparator
                    Next
                    ' Every value was followed by a separator, so removing the last character
                    ' leaves separators only between values: 7,Ann,, becomes 7,Ann, for the
                    ' example row above.
                    sTemp = Mid(sTemp, 1, sTemp.Length - 1)
                    pArray(iRows) = sTemp
                Next
                Return True
            Catch ex As SqlException
                SetError(ex.Message)
                pArray = Nothing
                Return False
            Catch ex As Exception
                SetError(ex.Message)
                pArray = Nothing
                Return False
            Finally
                dtRow = Nothing
            End Try

        End Function
        ''' <summary>
        ''' Reads a delimited text file through the Jet OLE DB text driver and returns it as a
        ''' DataSet named CSVFiles, or Nothing on failure. The DataSet holds one table named after
        ''' pFilename. pFilenamePath is the directory used as the Data Source, and pFilename is the
        ''' file queried as a table. The first line is read as data, so the driver names columns F1,
        ''' F2 and so on. pFields can supply names by position.
        ''' </summary>
        Public Function FillDatasetFromTextFile(ByVal pFilename As String, ByVal pFilenamePath As String, Optional ByVal pFields As String = "", Optional ByVal pOrderBy As String = "", Optional ByVal pSortOrder As __SortOrder = __SortOrder.Ascending) As DataSet
            '************************************************************************************************************************************************
            '** Function......: FillDatasetFromTextFile
            '** Purpose.......: fills a dataset from a text file
            '** Parameters....: pFilename(I) = filename
            '**               : pFilenamePath(I) = file path
            '**               : pFields(I) = optional fields
            '**               : pOrderBy(I) = optional order by
            '**             : pSortOrder(I) (Opt) = sort order
            '** Variables....:
            '** Returns......: @ dataset
            '************************************************************************************************************************************************
            'Declarations
            Dim dsDataset As New DataSet            'dataset to be filled
            Dim oleCsvDa As OleDbDataAdapter        'data adapter for csv
            Dim oleCsvCn As OleDbConnection         'connection for csv
            Dim sCsvConn As String                  'connection string for csv
            Dim sSort As String                     'sort
            Dim sSortField As String                'sort field
            Dim sHeader As String                   'header
            Dim aFields() As String                 'array of fields
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()

            Try
                'Create sql statement
                sHeader = ""
                sSort = ""
                ' The default sort target is pOrderBy in brackets. When pOrderBy matches one of
                ' pFields, the positional column name replaces it, so the query sorts on the
                ' source column rather than on the alias. When pOrderBy is empty no ORDER BY is
                ' added and pSortOrder has no effect.
                sSortField = "[" & pOrderBy & "]"
                If pSortOrder = __SortOrder.Ascending Then
                    sSort = " ASC"
                Else
                    sSort = " DESC"
                End If
                If pFields.Length > 0 Then
                    aFields = Split(pFields, ",")
                    sHeader = "SELECT "
                    For i As Integer = LBound(aFields) To UBound(aFields)
                        ' Fields map to columns by position: the first name in pFields aliases f1,
                        ' the second f2. For pFields Name,Age, pOrderBy age, Descending and file
                        ' data.csv, the query becomes SELECT f1 AS [Name], f2 AS [Age] FROM
                        ' data.csv ORDER BY f2 DESC.
                        sHeader &= "f" & (i + 1).ToString & " AS [" & aFields(i) & "]"
                        If i < UBound(aFields) Then
                            sHeader &= ", "
                        End If
                        ' The comparison ignores case but not spaces. With pFields Name, Age the
                        ' second name is ' Age' and does not match pOrderBy Age, so the sort falls
                        ' back to [Age].
                        If aFields(i).ToLower = pOrderBy.ToLower Then
                            sSortField = "f" & (i + 1).ToString
                        End If
                    Next
                    sHeader &= " FROM " & pFilename
                Else
                    ' Without pFields every column is selected under the driver's own F1, F2
                    ' names.
                    sHeader = "SELECT * FROM " & pFilename
                End If

                If pOrderBy.Length > 0 Then
                    sHeader &= " ORDER BY " & sSortField & sSort
                End If
                'Create the connection string.  Assumes first line has no column names
                sCsvConn = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & pFilenamePath & "; Extended Properties=""Text;HDR=NO;FORMAT=Delimited"""

                'Create a data adapter, connect and fill the dataset
                oleCsvCn = New OleDbConnection(sCsvConn)
                ' The connection is opened before the adapter is created. Fill uses an already
                ' open connection and leaves it open, so the Finally below is what closes it.
                oleCsvCn.Open()
                oleCsvDa = New OleDbDataAdapter(sHeader, oleCsvCn)
                dsDataset = New DataSet("CSVFiles")
                ' Fill creates a table named pFilename inside the dataset, so callers can read it
                ' by that name or as Tables(0).
                oleCsvDa.Fill(dsDataset, pFilename)
                oleCsvDa = Nothing
                ' The returned reference is fixed before Finally runs, so setting the local
                ' dsDataset to Nothing below does not change what the caller receives.
                Return dsDataset
            Catch ex As SqlException
                SetError(ex.Message)
                Return Nothing
            Catch ex As Exception
                SetError(ex.Message)
                Return Nothing
            Finally
                ' oleCsvCn is still Nothing when the failure happens before it is created, for
                ' example while building the query; the check avoids calling Close on Nothing.
                If oleCsvCn IsNot Nothing Then oleCsvCn.Close()
                Try
                    dsDataset.Dispose()
                Catch ex As SqlException
                Catch ex As Exception
                End Try
                dsDataset = Nothing
            End Try

        End Function
        ''' <summary>
        ''' Returns the column names of pDataset's first table joined by pSeparator, with the last
        ''' character cut off, or Nothing on failure. For columns Id and Name with the default comma
        ''' it returns Id,Name.
        ''' </summary>
        Public Function GetColumns(ByVal pDataset As DataSet, Optional ByVal pSeparator As String = ",") As String
            '************************************************************************************************************************************************
            '** Function......: GetColumns
            '** Purpose.......: returns the column names from a dataset
            '** Parameters....: pDataset(I) = dataset
            '**               : pSeparator(I) (Opt) = separator between the records
            '** Variables....:
            '** Returns......: @ the column names on a pSeparator delimited string
            '************************************************************************************************************************************************
            'Declarations
            Dim dtColumn As DataColumn          'data column
            Dim dtRow As DataRow                'data row
            Dim dtTable As DataTable            'data table
            Dim sTemp As String                 'temp string

            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()
            ' Tables(0) is read before the Try, so a dataset with no tables, or a Nothing dataset,
            ' raises the exception to the caller instead of setting IsError.
            dtTable = pDataset.Tables(0)
            Try

                'Loop through the table and return fields
                sTemp = ""
                For Each dtColumn In dtTable.Columns
                    sTemp &= dtColumn.ColumnName & pSeparator
                Next
                ' A table with no columns leaves sTemp empty. Mid is then called with length -1,
                ' which raises an exception that the Catch turns into Nothing.
                sTemp = Mid(sTemp, 1, sTemp.Length - 1)
                Return sTemp
            Catch ex As SqlException
                SetError(ex.Message)
                Return Nothing
            Catch ex As Exception
                SetError(ex.Message)
                Return Nothing
            Finally
                Try
                    dtTable.Dispose()
                Catch ex As SqlException
                Catch ex As Exception
                End Try
                Try
                    dtRow.Delete()
                Catch ex As SqlException
                Catch ex As Exception
                End Try
                Try
                    dtColumn.Dispose()
                Catch ex As SqlException
                Catch ex As Exception
                End Try
                dtColumn = Nothing
                dtRow = Nothing
                dtTable = Nothing
            End Try

        End Function
        ''' <summary>
        ''' Reads one column of the first matching row and returns it trimmed, as text, with DBNull
        ''' turned into an empty string. It returns Nothing when no row matches, the connection
        ''' fails or the query fails, so IsError is needed to tell an error from no match.
        ''' RecordCount is set to the number of matching rows, though only the first is read: for Id
        ''' &gt; 10 matching four rows it is 4.
        ''' </summary>
        Public Function GetField(ByVal pTable As String, ByVal pField As String, ByVal pWhere As String, Optional ByVal pTimeout As Long = 120) As Object
            '************************************************************************************************************************************************
            '** Function......: GetField
            '** Purpose.......: gets a field from a sql server database
            '** Parameters....: pTable(I)
            '**               : pField(I) = field to be selected
            '**               : pWhere(I) = where statement
            '**             : pTimeout(I) (Opt) = timeout
            '** Variables....: lRecordCount = record count
            '** Returns......: @ Nothing if no records
            '**               : @ string value
            '************************************************************************************************************************************************
            'Declarations
            'Variables
            Dim bOpen As Boolean                        'if connection was successfully opened
            Dim oReturn As Object                       'return value
            Dim sSql As String                          'dynamic sql string
            Dim cmd As SqlCommand                       'sql command
            Dim cnn As New SqlConnection()              'sql connection
            Dim da As SqlDataAdapter                    'sql data adapter
            Dim dsDataset As New DataSet                'dataset
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()
            bOpen = OpenConnection(cnn)
            ' RecordCount is reset to 0 before anything can fail, so it stays 0 on every failure
            ' path of this method.
            lRecordCount = 0
            If bOpen = True Then

                Try
                    'Build sql statement
                    sSql = ""
                    sSql &= "SELECT "
                    ' The field is bracketed in the select list and aliased to its own name, so
                    ' the value can be read back by pField below. For GetField(Users, Name, Id =
                    ' 5) the statement is SELECT [Name] AS Name FROM Users WHERE Id = 5, followed
                    ' by a trailing space.
                    sSql &= "[" & pField & "] AS " & pField
                    sSql &= " FROM "
                    sSql &= pTable
                    If pWhere.Trim.Length > 0 Then
                        sSql &= " WHERE " & pWhere & " "
                    End If

                    'Initialize Objects
                    da = New SqlDataAdapter(sSql, cnn)
                    ' A separate SqlCommand replaces the adapter's own select command so that
                    ' pTimeout can be applied. Both hold the same SQL text and connection.
                    cmd = New SqlCommand(sSql, cnn)
                    cmd.CommandTimeout = pTimeout
                    da.SelectCommand = cmd


                    'Create new dataset and fill from adapter
                    dsDataset = New DataSet()
                    da.Fill(dsDataset)

                    'Return
                    If dsDataset.Tables(0).Rows.Count > 0 Then
                        lRecordCount = dsDataset.Tables(0).Rows.Count
                        ' Trim returns a String, so numeric and date columns also come back as
                        ' text, formatted by the current culture.
                        oReturn = Trim(If(IsDBNull(dsDataset.Tables(0).Rows(0).Item(pField)), "", dsDataset.Tables(0).Rows(0).Item(pField)))
                        Return oReturn
                    Else
                        Return Nothing
                    End If
                Catch ex As SqlException
                    SetError(ex.Message)
                    Return Nothing
                Catch ex As Exception
                    SetError(ex.Message)
                    Return Nothing
                Finally
                    cnn.Close()
                    Try
                        cnn.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        da.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        cmd.Connection.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        dsDataset.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    cnn = Nothing
                    da = Nothing
                    cmd = Nothing
                    dsDataset = Nothing
                End Try
            End If
            cnn.Close()
            Try
                cnn.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                da.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                cmd.Connection.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                dsDataset.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cnn = Nothing
            da = Nothing
            cmd = Nothing
            dsDataset = Nothing
            Return Nothing
        End Function
        ''' <summary>
        ''' Reports whether a TCP connection to port 1433 can be made on pSQLServer, trying only the
        ''' first address the name resolves to. It does not log in or check a database, so True only
        ''' means something accepted a connection on that port. Resolution and connection failures
        ''' both return False with the reason in ErrorMessage. Connect blocks until the attempt
        ''' succeeds or fails.
        ''' </summary>
        Public Function IsSqlServerAvailable(ByVal pSQLServer As String) As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: IsSqlServerAvailable
            '** Purpose.......: checks if sql server is online
            '** Parameters....: pSQLServer(I) = sql server
            '** Variables....:
            '** Returns......: @ True/False if sql server is online
            '************************************************************************************************************************************************
            'Declarations
            Dim IpAddressOfSqlServer As Net.IPAddress
            Dim IpHost As New IPHostEntry
            Dim SqlServerClient As New System.Net.Sockets.TcpClient
            '------------------------------------------------------------------------------------------------------------------------------------------------
            ClearError()

            'Functions
            Try
                'Get Ip address of sql server
                IpHost = Dns.Resolve(pSQLServer)
                ' Only the first address is tried. A host with several addresses is reported
                ' unavailable if that one refuses, even if another address would answer.
                IpAddressOfSqlServer = IpHost.AddressList(0)

                'Connect to sql server at port 1433
                SqlServerClient.Connect(IpAddressOfSqlServer, 1433)
                Return True
            Catch ex As Exception
                SetError(ex.Message)
                Return False
            Finally
                ' The client is closed in Finally whatever the outcome, so the test connection is
                ' dropped straight after it is made.
                SqlServerClient.Close()
                SqlServerClient = Nothing
                IpAddressOfSqlServer = Nothing
                IpHost = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Runs pSqlStatement as text and returns the filled DataSet, with RecordCount set to the
        ''' row count of its first table. On failure it returns Nothing and sets RecordCount to -1.
        ''' A statement that returns no result set leaves the dataset without tables. Tables(0) then
        ''' fails, and the call is reported as an error even though the statement ran.
        ''' </summary>
        Public Function ReturnDataset(ByVal pSqlStatement As String, Optional ByVal pTimeout As Long = 120) As DataSet
            '************************************************************************************************************************************************
            '** Subroutine....: ReturnDataset
            '** Purpose.......: Returns a dataset of records
            '** Parameters....: pSqlStatement(I)
            '**             : pTimeout(I) (Opt) = timeout
            '** Variables....: lRecordCount = record count
            '** Returns......: @ dataset
            '************************************************************************************************************************************************
            'Declarations

            'Variables
            Dim bOpen As Boolean                        'if connection was successfully opened
            Dim cmd As SqlCommand                       'sql command
            Dim cnn As New SqlConnection()              'sql connection
            Dim da As SqlDataAdapter                    'sql data adapter
            Dim dsDataset As New DataSet                'dataset
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()
            bOpen = OpenConnection(cnn)

            If bOpen = True Then
                Try
                    lRecordCount = 0

                    'Initialize Objects
                    da = New SqlDataAdapter(pSqlStatement, cnn)
                    ' As in GetField, the separate command exists to carry pTimeout.
                    cmd = New SqlCommand(pSqlStatement, cnn)
                    cmd.CommandTimeout = pTimeout
                    da.SelectCommand = cmd

                    'Create new dataset and fill from adapter
                    dsDataset = New DataSet()
                    ' Fill runs on the already open connection and leaves it open. Disposing the
                    ' adapter straight after does not affect the filled dataset. The repeat
                    ' Dispose in Finally sits in its own Try.
                    da.Fill(dsDataset)
                    Try
                        da.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try

                    'Return
                    lRecordCount = dsDataset.Tables(0).Rows.Count
                    Return dsDataset
                Catch ex As SqlException
                    SetError(ex.Message)
                    ' A failure leaves RecordCount at -1 and returns Nothing, so callers can test
                    ' either the result or RecordCount.
                    lRecordCount = -1
                    Return Nothing
                Catch ex As Exception
                    SetError(ex.Message)
                    lRecordCount = -1
                    Return Nothing
                Finally
                    cnn.Close()
                    Try
                        cnn.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        da.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        cmd.Connection.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        dsDataset.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    cnn = Nothing
                    da = Nothing
                    cmd = Nothing
                    dsDataset = Nothing
                End Try
            End If
            cnn.Close()
            Try
                cnn.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                da.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                cmd.Connection.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                dsDataset.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cnn = Nothing
            da = Nothing
            cmd = Nothing
            dsDataset = Nothing
            ' Reached only when OpenConnection failed. RecordCount -1 marks the failure, as in the
            ' Catch blocks.
            lRecordCount = -1
            Return Nothing
        End Function
        ''' <summary>
        ''' Calls the stored procedure pStoredProcedure with the given input parameters and returns
        ''' its results in a DataSet. The adapter creates one table per result set, and RecordCount
        ''' is set to the rows of the first. Failure gives Nothing and RecordCount -1. A procedure
        ''' that returns no result set is treated as a failure, for the same reason as in
        ''' ReturnDataset.
        ''' </summary>
        Public Function ReturnDatasetFromSP(ByVal pStoredProcedure As String, Optional ByVal pParameters() As StoredProcedureParameters = Nothing, Optional ByVal pTimeout As Long = 120) As DataSet
            '************************************************************************************************************************************************
            '** Subroutine....: ReturnDatasetFromSP
            '** Purpose.......: Returns a dataset of records from a stored procedure
            '** Parameters....: pStoredProcedure(I)
            '**               : pParameters(I) (optional) = paramaters
            '**             : pTimeout(I) (Opt) = timeout
            '** Variables....: lRecordCount = record count
            '** Returns......: @ dataset
            '************************************************************************************************************************************************
            'Declarations

            'Variables
            Dim bOpen As Boolean                        'if connection was successfully opened
            Dim cmd As SqlCommand                       'sql comamnd
            Dim cnn As New SqlConnection()              'sql connection
            Dim da As New SqlDataAdapter()              'sql data adapter
            Dim dsDataset As New DataSet                'dataset
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()
            bOpen = OpenConnection(cnn)

            If bOpen = True Then
                Try
                    lRecordCount = 0
                    cmd = New SqlCommand()
                    cmd.Connection = cnn
                    ' CommandType is fixed to StoredProcedure here, so pStoredProcedure must be a
                    ' procedure name, not a statement.
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = pTimeout
                    cmd.CommandText = pStoredProcedure
                    If pParameters Is Nothing = False Then
                        Dim oParameter As SqlParameter
                        oParameter = New SqlParameter
                        For i As Integer = LBound(pParameters) To UBound(pParameters)
                            oParameter = New SqlParameter
                            oParameter.SqlDbType = pParameters(i).spType
                            oParameter.Value = pParameters(i).spValue
                            oParameter.Direction = ParameterDirection.Input
                            oParameter.ParameterName = pParameters(i).spName
                            cmd.Parameters.Add(oParameter)
                        Next
                        oParameter = Nothing
                    End If

                    'Initialize Objects
                    lRecordCount = 0
                    ' The adapter was created empty, so this command is its only source of SQL,
                    ' connection, parameters and timeout.
                    da.SelectCommand = cmd
                    da.Fill(dsDataset)
                    Try
                        da.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try

                    'Return
                    lRecordCount = dsDataset.Tables(0).Rows.Count
                    Return dsDataset
                Catch ex As SqlException
                    SetError(ex.Message)
                    lRecordCount = -1
                    Return Nothing
                Catch ex As Exception
                    SetError(ex.Message)
                    lRecordCount = -1
                    Return Nothing
                Finally
                    cnn.Close()
                    Try
                        cnn.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        da.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        cmd.Connection.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        dsDataset.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    cnn = Nothing
                    da = Nothing
                    cmd = Nothing
                    dsDataset = Nothing
                End Try
            End If
            ' Reached only when OpenConnection failed. RecordCount -1 marks the failure, and the
            ' connection is released through Dispose.
            lRecordCount = -1
            Try
                cnn.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                cmd.Connection.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                dsDataset.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cnn = Nothing
            da = Nothing
            cmd = Nothing
            dsDataset = Nothing
            Return Nothing
        End Function
        Public Function UpdateField(ByVal pTable As String, ByVal pField As String, ByVal pValue As String, Optional ByVal pWhere As String = "", Optional ByVal pTimeout As Long = 120) As Long
            '************************************************************************************************************************************************
            '** Function......: UpdateField
            '** Purpose.......: updates a field from a sql server database
            '** Parameters....: pTable(I)
            '**              : pField(I)
            '**              : pValue(I)
            '**              : pWhere(I)
            '**             : pTimeout(I) (Opt) = timeout
            '** Returns......: @ lCount or -1
            '************************************************************************************************************************************************
            'Declarations
            'Variables
            Dim bOpen As Boolean                    'if connection was successfully opened
            Dim sSql As String                      'sql statement
            Dim cmd As New SqlCommand               'sql command
            Dim cnn As New SqlConnection()          'sql connection
            Dim lCount As Long                      'test variable
            Dim lReturn As Long                     'return value
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()

            'Open connection
            bOpen = OpenConnection(cnn)
            If bOpen = True Then
                Try

                    'Open the database
                    sSql = "UPDATE " & pTable & " SET " & pField & " = @pValue"
                    ' An empty or blank pWhere updates every row of the table.
                    If pWhere.Trim.Length > 0 Then
                        sSql &= " WHERE " & pWhere
                    End If
                    cmd.CommandText = sSql
                    ' AddWithValue infers the parameter type from the String, so pValue is sent as
                    ' text and SQL Server converts it to the column's type. A value it cannot
                    ' convert fails the command, and the method returns -1.
                    cmd.Parameters.AddWithValue("@pValue", pValue)
                    cmd.Connection = cnn
                    cmd.CommandTimeout = pTimeout

                    'Execute the query
                    lCount = cmd.ExecuteNonQuery

                    'Return
                    lReturn = lCount
                    Return lReturn
                Catch ex As SqlException
                    SetError(ex.Message)
                    lReturn = -1
                    Return lReturn
                Catch ex As Exception
                    SetError(ex.Message)
                    lReturn = -1
                    Return lReturn
                Finally
                    cnn.Close()
                    Try
                        cnn.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        cmd.Connection.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    cnn = Nothing
                    cmd = Nothing
                End Try
            End If
            cnn.Close()
            Try
                cnn.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                cmd.Connection.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cnn = Nothing
            cmd = Nothing
            Return -1
        End Function
        Public Function UpdateRecords(ByVal pTable As String, ByVal pFields As String, ByVal pValues As String, Optional ByVal pWhere As String = "", Optional ByVal pSeparator As String = ",", Optional ByVal pTimeout As Long = 120) As Long
            '************************************************************************************************************************************************
            '** Function......: UpdateRecords
            '** Purpose.......: Updates one or more fields in a table
            '** Parameters....: pTable(I)
            '**               : pFields(I) = fields to be updated
            '**               : pValues(I) = values of the fields to be updated
            '**               : pSeparator(I) (Opt) = separator between the records
            '**             : pTimeout(I) (Opt) = timeout
            '** Returns......: (I) records changed or -1 if error
            '************************************************************************************************************************************************
            'Declarations
            'Variables
            Dim bOpen As Boolean                    'if connection was successfully opened
            Dim sSql As String                      'sql statement
            Dim cmd As New SqlCommand               'sql command
            Dim cnn As New SqlConnection()          'sql connection
            Dim lCount As Long                      'test variable
            Dim lReturn As Long                     'return value
            Dim aFields() As String                 'array of fields
            Dim aValues() As String                 'array of values
            '------------------------------------------------------------------------------------------------------------------------------------------------
            'Functions

            'Initialize
            ClearError()

            'Open connection
            bOpen = OpenConnection(cnn)
            If bOpen = True Then
                Try

                    'Open the database
                    lCount = 0
                    ' A value that itself contains the separator splits into extra pieces. For
                    ' fields A,B and values x,y,z the counts differ and the check below rejects
                    ' the call, so the separator must be a character that cannot appear in the
                    ' data.
                    aFields = Split(pFields, pSeparator)
                    aValues = Split(pValues, pSeparator)

                    'Validate
                    If UBound(aFields) <> UBound(aValues) Then
                        ' Mismatched counts stop the call before any SQL is sent. It returns -1
                        ' with this message.
                        Throw New Exception("Fields and values do not match")
                    End If

                    'Build sql statement
                    sSql = "UPDATE " & pTable & " SET "
                    ' Split returns a zero-based array, so parameter names start at @p0. A comma
                    ' and space separate the assignments, with none after the last.
                    For i As Byte = LBound(aFields) To UBound(aFields)
                        sSql &= aFields(i) & " = " & "@p" & i.ToString
                        cmd.Parameters.AddWithValue("@p" & i.ToString, aValues(i))
                        If i < UBound(aFields) Then
                            sSql &= ", "
                        End If
                    Next

                    'Values
                    If pWhere.Trim.Length > 0 Then
                        ' An empty or blank pWhere applies the update to every row of the table.
                        sSql &= " WHERE " & pWhere
                    End If
                    cmd.CommandText = sSql
                    cmd.Connection = cnn
                    cmd.CommandTimeout = pTimeout

                    'Execute the query
                    lCount = cmd.ExecuteNonQuery

                    'Return
                    lReturn = lCount
                    Return lReturn
                Catch ex As SqlException
                    SetError(ex.Message)
                    lReturn = -1
                    Return lReturn
                Catch ex As Exception
                    SetError(ex.Message)
                    lReturn = -1
                    Return lReturn
                Finally
                    ' Disposing an open SqlConnection closes it, so the connection is released
                    ' here without a separate Close call.
                    Try
                        cnn.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    Try
                        cmd.Connection.Dispose()
                    Catch ex As SqlException
                    Catch ex As Exception
                    End Try
                    cnn = Nothing
                    cmd = Nothing
                End Try
            End If
            Try
                cnn.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Try
                cmd.Connection.Dispose()
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cnn = Nothing
            cmd = Nothing
            Return -1
        End Function

    End Class


    ''' <summary>
    ''' Sends mail through System.Net.Mail, reporting failures through its IsError and ErrorMessage
    ''' pair like _Sql and _Files. SendEmail checks its inputs, builds one MailMessage and can
    ''' attach a file after checking through _Files that it exists. It sends through either the
    ''' SmtpClient configured by the application's mail settings or one pointed at pServer.
    ''' </summary>
    Public Class _Email
        'purpose: class to work with email related functions

        '************************************************************
        '** Class.....: _Email
        '** Purpose...: Email Class
        '************************************************************
        '** Declarations
        '** Variables
        Private bIsErrorEmail As Boolean         'if an error has occured in the class
        Private sErrorMessageEmail As String     'the error message

        '************************************************************************************************************************************************
        '** Properties/SetErrors
        '************************************************************************************************************************************************
        Public Enum __Format As Byte
            ''' <summary>
            ''' HTML sets IsBodyHtml. Text, or any other value, sends a plain text body.
            ''' </summary>
            HTML = 1
            Text = 2
        End Enum
        Public Property IsError() As Boolean
            Get
                Return bIsErrorEmail
            End Get
            Set(ByVal Value As Boolean)
                bIsErrorEmail = Value
            End Set
        End Property
        Public Property ErrorMessage() As String
            Get
                Return sErrorMessageEmail
            End Get
            Set(ByVal Value As String)
                sErrorMessageEmail = Value
            End Set
        End Property
        ''' <summary>
        ''' No value is returned, so the Boolean result is False; the function is called for its
        ''' effect on the error fields.
        ''' </summary>
        Private Function ClearError() As Boolean
            bIsErrorEmail = False
            sErrorMessageEmail = ""
        End Function
        Private Function SetError(ByVal pErrorMessage As String) As Boolean
            bIsErrorEmail = True
            sErrorMessageEmail = pErrorMessage
        End Function
        '************************************************************************************************************************************************
        '** Subroutines/Functions
        '************************************************************************************************************************************************
        Public Function SendEmail(ByVal pFrom As String, ByVal pTo As String, ByVal pSubject As String, ByVal pMessage As String, Optional ByVal pBcc As String = "", Optional ByVal pFormat As __Format = __Format.Text, Optional ByVal pAttachFile As String = "", Optional ByVal pServer As String = "") As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: SendEmail
            '** Purpose.......: Sends a formatted email
            '** Parameters....: pFrom(I) = email address of the sender
            '**               : pTo(I) = email address of the recipient
            '**               : pSubject(I) = subject of the email
            '**               : pMessage(I) = email message
            '**               : pBcc(I) (Opt) = blind carbon copied address
            '**             : pFormat(I) (Opt) = format of the email
            '**             : pAttachFile(I) (Opt) = name of the file to attach
            '**             : pServer(I) (Opt) = mail server
            '** Variables....:
            '**
            '**
            '** Returns......: @ True/False
            '************************************************************************************************************************************************
            'Declarations
            Dim oClient As New SmtpClient           'smtp client
            Dim oMessage As New MailMessage         'mail message
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            ClearError()
            ' Validation happens inside the Try, so a missing field is reported like any other
            ' failure: False, with the message in ErrorMessage. pTo and pBcc each take a single
            ' address. Nothing in any string argument fails at its Length check.
            Try
                'Do some checks
                If pFrom.Length = 0 Then
                    Throw New Exception("Missing 'from' field")
                End If
                ' And evaluates both sides, so pBcc is read even when pTo is filled. The message
                ' needs at least one recipient, in To or Bcc.
                If pTo.Length = 0 And pBcc.Length = 0 Then
                    Throw New Exception("Both 'to' and 'bcc' fields can not be empty")
                End If
                If pSubject.Length = 0 Then
                    Throw New Exception("Missing 'subject' field")
                End If

                'Build the message
                With oMessage
                    ' MailAddress throws FormatException for a malformed address, which ends the
                    ' call with False before anything is sent.
                    .From = New MailAddress(pFrom)
                    If pTo.Length > 0 Then .To.Add(New MailAddress(pTo))
                    If pBcc.Length > 0 Then .Bcc.Add(New MailAddress(pBcc))
                    .Subject = pSubject
                    .Body = pMessage
                    .IsBodyHtml = (pFormat = __Format.HTML)
                    ' An attachment path that does not exist is skipped without an error, so the
                    ' mail is still sent and IsError stays False. The _Files instance keeps its
                    ' own error state, separate from this class.
                    If pAttachFile.Length > 0 Then
                        Dim oFiles As New _Files
                        If oFiles.FileExists(pAttachFile) = True Then
                            With oMessage
                                .Attachments.Add(New Attachment(pAttachFile))
                            End With
                        End If
                        oFiles = Nothing
                    End If
                End With

                'Determine if a server is used
                If pServer <> "" Then
                    ' Without pServer, the SmtpClient created in the declarations takes its host
                    ' and port from the application's mail settings. Otherwise a new client for
                    ' the host pServer on the default SMTP port replaces it.
                    oClient = New SmtpClient(pServer)
                End If

                'Send it
                oClient.Send(oMessage)
                Return True
            Catch ex As Exception
                SetError(ex.Message)
                Return False
            Finally
                ' Disposing the message also disposes its attachments, so the attached file is not
                ' left open after the call.
                oMessage.Dispose()
                oMessage = Nothing
                oClient = Nothing
            End Try

        End Function


    End Class

    ''' <summary>
    ''' File and directory helpers over System.IO. Each method reports failure as False or Nothing
    ''' with the reason in ErrorMessage rather than throwing, except for the steps that run before a
    ''' Try. On success, each stream a method opens is closed by that same method before it returns.
    ''' </summary>
    Public Class _Files
        'purpose: class to work with files and directories

        '************************************************************
        '** Class.....: _Files
        '** Purpose...: File Class
        '************************************************************
        '** Declarations

        '** Variables
        Private bIsErrorFiles As Boolean        'if an error has occured in the class
        Private sErrorMessageFiles As String    'the error message

        '** Enumerations
        Public Enum __FileDetails As Byte
            ''' <summary>
            ''' Selects what GetFileDetails returns. Path is the directory name, Size the length in
            ''' bytes, Extension the extension with its leading dot, and Fullname the absolute path.
            ''' The two dates are local times.
            ''' </summary>
            Path = 1
            Size = 2
            Extension = 3
            Fullname = 4
            CreatedDate = 5
            ModifiedDate = 6
        End Enum
        '************************************************************************************************************************************************
        '** Properties/SetErrors
        '************************************************************************************************************************************************
        Public Property IsError() As Boolean
            Get
                Return bIsErrorFiles
            End Get
            Set(ByVal Value As Boolean)
                bIsErrorFiles = Value
            End Set
        End Property
        Public Property ErrorMessage() As String
            Get
                Return sErrorMessageFiles
            End Get
            Set(ByVal Value As String)
                sErrorMessageFiles = Value
            End Set
        End Property
        Private Function ClearError()
            bIsErrorFiles = False
            sErrorMessageFiles = ""
        End Function
        Private Function SetError(ByVal pErrorMessage As String)
            bIsErrorFiles = True
            sErrorMessageFiles = pErrorMessage
        End Function

        '************************************************************************************************************************************************
        '** Subroutines/Functions
        '************************************************************************************************************************************************

        Public Function AppendToFile(ByVal pText As String, ByVal pFilename As String) As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: AppendToFile
            '** Purpose.......: Appends a line of text to an existing file
            '** Parameters....: pText(I) = text to be appended
            '**               : pFilename(I) = filename to be appended
            '** Variables....:
            '** Returns......: @ True/False
            '************************************************************************************************************************************************
            'Declarations
            Dim fsFileStream As FileStream          'stream
            Dim swStreamWriter As StreamWriter      'writer
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            ClearError()

            'Functions
            Try
                ' FileMode.Append opens the file positioned at its end and creates it when it does
                ' not exist, so this also starts a new file. Append mode works only with write
                ' access, which is what is requested.
                fsFileStream = File.Open(pFilename, FileMode.Append, FileAccess.Write)
                swStreamWriter = New StreamWriter(fsFileStream)
                'Append the line of text
                swStreamWriter.WriteLine(pText)

                'return 
                swStreamWriter.Close()
                ' The StreamWriter writes UTF-8 without a byte order mark, and WriteLine adds
                ' Environment.NewLine after pText. Closing the writer flushes it and closes the
                ' underlying stream, so this Close has nothing left to do.
                fsFileStream.Close()
                fsFileStream = Nothing
                swStreamWriter = Nothing
                Return True
            Catch ex As Exception
                SetError(ex.Message)
                fsFileStream = Nothing
                swStreamWriter = Nothing
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Copies one file. pSource and pTarget are full file paths, and the target must include a
        ''' file name. With pOverwrite False an existing target raises IOException and the method
        ''' returns False; with the default True the target is replaced.
        ''' </summary>
        Public Function CopyFile(ByVal pSource As String, ByVal pTarget As String, Optional ByVal pOverwrite As Boolean = True) As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: CopyFile
            '** Purpose.......: Copy a file from a source to a target
            '** Parameters....: pSource(I) = source directory
            '**               : pTarget(I) = target directory
            '**             : pOverwrite(I) (Opt) = overwrite existing file (T) or not (F)
            '** Variables....:
            '** Returns......: @ True/False
            '************************************************************************************************************************************************
            'Declarations
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            ClearError()

            'Functions
            Try
                System.IO.File.Copy(pSource, pTarget, pOverwrite)
                Return True
            Catch ex As System.IO.IOException
                SetError(ex.Message)
                Return False
            Catch ex As Exception
                SetError(ex.Message)
                Return False
            End Try

        End Function
        Public Function DeleteFile(ByVal pFilename As String) As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: DeleteFile
            '** Purpose.......: deletes a single file
            '** Parameters....: pFilename(I) = file to be deleted
            '** Variables....:
            '** Returns......: @ True (deleted) or false (not deleted)
            '************************************************************************************************************************************************
            'Declarations
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            ClearError()

            'Functions
            Try
                ' File.Delete does not throw when the file is absent, so a missing file returns
                ' True. A missing directory, a malformed path, or a read-only or locked file
                ' produces False.
                System.IO.File.Delete(pFilename)
                Return True
            Catch ex As System.IO.FileNotFoundException
                SetError(ex.Message)
                Return False
            Catch ex As Exception
                SetError(ex.Message)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Deletes every file directly inside pDirectory; subdirectories and their files are left
        ''' in place. Deletion stops at the first file that fails, for example one that is read-only
        ''' or in use, and files deleted before it stay deleted.
        ''' </summary>
        Public Function DeleteFiles(ByVal pDirectory As String) As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: DeleteFiles
            '** Purpose.......: Deletes all files in a directory
            '** Parameters....: pDirectory(I) = directory to be emptied
            '** Variables....:
            '** Returns......: @ true/false
            '************************************************************************************************************************************************
            'Declarations
            Dim di As New System.IO.DirectoryInfo(pDirectory)       'directory info
            Dim flInfo As System.IO.FileInfo                        'file info for the current file
            ' GetFiles runs here in the declarations, outside the Try, so pDirectory must exist. A
            ' missing directory raises DirectoryNotFoundException to the caller instead of
            ' returning False.
            Dim aryFLInfo As System.IO.FileInfo() = di.GetFiles     'array of files
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            ClearError()
            Try
                'Loop through the directory
                For Each flInfo In aryFLInfo
                    flInfo.Delete()
                Next flInfo

                'If here, no error
                Return True
            Catch ex As Exception
                SetError(ex.Message)
                Return False
            Finally
                di = Nothing
                aryFLInfo = Nothing
                flInfo = Nothing
            End Try

        End Function
        ''' <summary>
        ''' Works like DeleteFiles(pDirectory), but deletes only files whose extension matches
        ''' pExtension, ignoring case. The directory must exist for the same reason as in the other
        ''' overload.
        ''' </summary>
        Public Function DeleteFiles(ByVal pDirectory As String, ByVal pExtension As String) As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: DeleteFiles
            '** Purpose.......: Deletes all files by extension in a directory
            '** Parameters....: pDirectory(I) = directory
            '**               : pExtension(I) = extension
            '** Variables....:
            '** Returns......: @ true/false
            '************************************************************************************************************************************************
            'Declarations
            Dim di As New System.IO.DirectoryInfo(pDirectory)       'directory info
            Dim flInfo As System.IO.FileInfo                        'file info for the current file
            Dim aryFLInfo As System.IO.FileInfo() = di.GetFiles     'array of files
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            ClearError()
            Try
                'Loop through the directory
                For Each flInfo In aryFLInfo
                    ' pExtension is given without its dot. txt matches report.TXT, because both
                    ' sides become .txt, while .txt would be compared as ..txt and match nothing.
                    If flInfo.Extension.ToLower = "." & pExtension.ToLower Then
                        flInfo.Delete()
                    End If
                Next flInfo

                'If here, no error
                Return True
            Catch ex As Exception
                SetError(ex.Message)
                Return False
            Finally
                di = Nothing
                aryFLInfo = Nothing
                flInfo = Nothing
            End Try

        End Function
        ''' <summary>
        ''' File.Exists returns False instead of throwing for an empty, invalid or inaccessible
        ''' path, so False means the file is either absent or could not be checked.
        ''' </summary>
        Public Function FileExists(ByVal pFilename As String) As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: FileExists
            '** Purpose.......: Checks if a file exists
            '** Parameters....: Filename(I) = file name to be checked
            '** Variables....:
            '** Returns......: @ True if file exists, False if file doesn't exists
            '************************************************************************************************************************************************
            'Declarations
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            ClearError()
            Try
                'Check if the file exists and return result
                Return System.IO.File.Exists(pFilename)
            Catch ex As System.IO.FileNotFoundException
                SetError(ex.Message)
                Return False
            Catch ex As Exception
                SetError(ex.Message)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns one property of pFilename chosen by pFileDetails, as an Object the caller must
        ''' cast: Date for the two dates, Long for Size, String otherwise. A value outside the
        ''' enumeration matches no Case, and the function returns Nothing without setting IsError.
        ''' </summary>
        Public Function GetFileDetails(ByVal pFilename As String, Optional ByVal pFileDetails As __FileDetails = __FileDetails.Size) As Object
            '************************************************************************************************************************************************
            '** Subroutine....: GetFileDetails
            '** Purpose.......: Returns information for a specified file
            '** Parameters....: pFilename(I) = filename to get the details for
            '**               : pFileDetails(I) (Opt) = details to return
            '** Variables....:
            '** Returns......: Information for the specified file
            '************************************************************************************************************************************************
            'Declarations
            Dim flInfo As New System.IO.FileInfo(pFilename)         'current file
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            ClearError()
            ' The FileInfo is built before the Try, so an empty or malformed path throws to the
            ' caller. For a file that does not exist, Size raises FileNotFoundException, which is
            ' an IOException, and the method returns Nothing with IsError set.
            Try
                'Get the file information for the specified file based on the requested detail
                Select Case pFileDetails
                    Case __FileDetails.CreatedDate
                        Return flInfo.CreationTime
                    Case __FileDetails.Extension
                        Return flInfo.Extension
                    Case __FileDetails.Fullname
                        Return flInfo.FullName
                    Case __FileDetails.ModifiedDate
                        Return flInfo.LastWriteTime
                    Case __FileDetails.Path
                        Return flInfo.DirectoryName
                    Case __FileDetails.Size
                        Return flInfo.Length               'returns Long
                End Select
            Catch ex As System.IO.IOException
                SetError(ex.Message)
                Return Nothing
            Catch ex As Exception
                SetError(ex.Message)
                Return Nothing
            Finally
                flInfo = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns the whole file as one string, or Nothing on failure. Opening and reading sit in
        ''' separate Try blocks, so a failure to open returns before the reader is used.
        ''' StreamReader honours a byte order mark and otherwise reads the file as UTF-8.
        ''' </summary>
        Public Function ReadFile(ByVal pFilename As String) As String
            '************************************************************************************************************************************************
            '** Subroutine....: ReadFile
            '** Purpose.......: Reads a file into a string
            '** Parameters....: pFilename(I) = File to be read
            '** Variables....:
            '** Returns......: @ Contents of file
            '************************************************************************************************************************************************
            'Declarations
            Dim fsFileStream As FileStream          'stream
            Dim srStreamReader As StreamReader      'stream reader
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            Try
                ClearError()
                ' FileMode.Open requires the file to exist. A missing file gives
                ' FileNotFoundException, caught as an IOException.
                fsFileStream = File.Open(pFilename, FileMode.Open, FileAccess.Read)
                srStreamReader = New StreamReader(fsFileStream)
            Catch ex As System.IO.IOException
                SetError(ex.Message)
                Return Nothing
            Catch ex As Exception
                SetError(ex.Message)
                Return Nothing
            End Try

            'Read file
            Try
                'Initialize
                Dim sReadText As String

                'Read from beginning of file and return
                sReadText = srStreamReader.ReadToEnd
                ' Closing the reader also closes fsFileStream, so the following Close adds
                ' nothing. Both are closed before the text is returned.
                srStreamReader.Close()
                fsFileStream.Close()
                fsFileStream = Nothing
                srStreamReader = Nothing
                Return sReadText
            Catch ex As System.IO.IOException
                SetError(ex.Message)
                Return Nothing
            Catch ex As Exception
                SetError(ex.Message)
                Return Nothing
            Finally
                fsFileStream = Nothing
                srStreamReader = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Reads the whole file and splits it on pEOLCharacter, returning a String array typed as
        ''' Array, or Nothing on failure. A trailing delimiter gives an empty last element: text
        ''' one, CRLF, two, CRLF split on vbCrLf gives one, two and an empty string. Splitting a
        ''' CRLF file on vbLf alone leaves a carriage return at the end of each line.
        ''' </summary>
        Public Function ReadFileToArray(ByVal pFilename As String, ByVal pEOLCharacter As String) As Array
            '************************************************************************************************************************************************
            '** Subroutine....: ReadFileToArray
            '** Purpose.......: Reads a file into an array
            '** Parameters....: pFilename(I) = File to be read
            '**               : pEOLCharacter(I) = End of line character
            '** Variables....:
            '** Returns......: @ Contents of file
            '************************************************************************************************************************************************
            'Declarations
            Dim aryData As Array                            'array to return
            Dim fsFileStream As FileStream                  'stream
            Dim srStreamReader As StreamReader              'stream reader
            Dim sReadText As String                         'string to store the read text
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            ClearError()
            Try
                fsFileStream = File.Open(pFilename, FileMode.Open, FileAccess.Read)
                srStreamReader = New StreamReader(fsFileStream)
                'Read from beginning of file and return
                sReadText = srStreamReader.ReadToEnd
                ' With an empty delimiter, Visual Basic Split returns a single element holding the
                ' whole text. An empty file gives one empty element.
                aryData = Split(sReadText, pEOLCharacter)
                srStreamReader.Close()
                fsFileStream.Close()
                Return aryData
            Catch ex As Exception
                SetError(ex.Message)
                Return Nothing
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Writes entries to a Windows event log through System.Diagnostics.EventLog. It keeps no error
    ''' state, so a failure shows only as a False result.
    ''' </summary>
    Public Class _EventLog
        'purpose: class to work with the windows event log

        Public Function WriteEventLog(ByVal pEventLog As String, ByVal pMessage As String, ByVal pType As EventLogEntryType) As Boolean
            '************************************************************************************************************************************************
            '** Subroutine....: WriteEventLog
            '** Purpose.......: Logs an event in the application event log
            '** Parameters....: pEventLog(I) = windows event log
            '**               : pMessage(I) = message to log
            '**               : pType(I) = type of log entry
            '** Variables....: 
            '** Returns......: @ True/False
            '************************************************************************************************************************************************
            'Declarations
            '------------------------------------------------------------------------------------------------------------------------------------------------

            'Initialize
            Try

                'If event log does not exists, create it
                If EventLog.SourceExists(pEventLog) = False Then
                    ' The same name is used as both source and log, so a new name creates a custom
                    ' log named after the source. Checking and creating sources needs
                    ' administrative rights; without them the call lands in the Catch and returns
                    ' False.
                    EventLog.CreateEventSource(pEventLog, pEventLog)
                End If

                'Create a log object
                Dim oEventLog As New EventLog()
                ' Source and Log both take pEventLog, matching the registration made above.
                oEventLog.Source = pEventLog
                oEventLog.Log = pEventLog

                'Write the entry to the log
                oEventLog.WriteEntry(pMessage, pType)
                oEventLog.Dispose()
                Return True
            Catch ex As Exception
                ' Any exception, lacking permission included, returns False, and its message is
                ' discarded.
                Return False
            End Try

        End Function

    End Class

End Class
