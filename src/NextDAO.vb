Imports System.Data.OleDb
Imports System.Text

''' <summary>
''' Wraps one OleDb connection that each query method opens before use and closes afterwards, and
''' builds quoted SQL literals, INSERT statements, XML and HTML link columns from query results.
''' </summary>
Public Class NextDAO

    ''' <summary>
    ''' Shared by all instance methods; Init and TestConnection replace it, so after TestConnection
    ''' this object targets the tested connection string instead of the default catalog.
    ''' </summary>
    Public Connection As OleDb.OleDbConnection = Nothing
    Sub New()
        Try

            ' Binds to a fixed catalog, while server and password come from application settings
            ' through GetConnectionString.
            Init("Parewa_sms")

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub Init(ByVal StrDB As String)
        ' Only creates the connection object; nothing is opened until a query method calls
        ' OpenConnection.
        Connection = New OleDbConnection(GetConnectionString(StrDB))
    End Sub

    ' Test the SQL Server connection and report the problem if failure.
    Public Sub TestConnection(ByVal DType As String, ByVal ConString As String)
        Try
            ' Replaces the instance connection, so later queries on this object run against
            ' ConString.
            Connection = New OleDbConnection(ConString)
            OpenConnection()
            CloseConnection()
        Catch ex As Exception
            ' Failure is reported only through SubFunctions.CriticalMsg; no exception reaches the
            ' caller, who must check that field.
            SubFunctions.CriticalMsg = ex.Message
        End Try
    End Sub

    ' Open the database connection
    Public Sub OpenConnection()
        Try
            ' An open connection is closed first because Open on an already open OleDbConnection
            ' throws InvalidOperationException.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
            Connection.Open()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    'Close the database connection
    Public Sub CloseConnection()
        Try
            ' Returns without action when the connection is not open, so the double close in
            ' ExecuteDataset has no effect; close errors go to SubFunctions.CriticalMsg.
            If Not Connection.State = ConnectionState.Open Then : Return : End If
            Connection.Close()
        Catch ex As Exception
            SubFunctions.CriticalMsg = ex.Message
        End Try
    End Sub

    ' Get the sql connection string
    Public Shared Function GetConnectionString(ByVal StrDB As String) As String
        ' Builds an OLE DB string for SQL Server from the Password and ServerAddress settings,
        ' with StrDB inserted as the initial catalog.
        Dim strCon As String = "Provider=SQLOLEDB.1;Persist Security Info=False;User ID=sa;pwd=" & My.Settings.Password & ";Initial Catalog=" & StrDB & ";Data Source=" & My.Settings.ServerAddress
        Return strCon
    End Function

    ' Execute sql and return a dataset
    Public Function ExecuteDataset(ByVal sql As String) As DataSet
        Dim ds As New DataSet
        Dim da As OleDb.OleDbDataAdapter = Nothing
        Try
            ' Opens the connection for this call only; Fill loads every result set the SQL returns
            ' as a separate table, and the Finally block closes the connection on both success and
            ' failure.
            OpenConnection()
            da = New OleDb.OleDbDataAdapter(sql, Connection)
            da.Fill(ds)
            da.Dispose()
            CloseConnection()
        Catch ex As Exception
            Throw ex
        Finally
            da = Nothing
            CloseConnection()
        End Try
        Return ds
    End Function

    ' Execute sql and return  a datatable
    Public Function ExecuteDataTable(ByVal sql As String) As DataTable
        Try
            Dim ds As DataSet = ExecuteDataset(sql)
            ' Returns Nothing for a statement with no result set or one without columns, such as a
            ' plain UPDATE; otherwise only the first table is returned and later result sets are
            ' dropped.
            If ds Is Nothing Or ds.Tables.Count = 0 Then Return Nothing
            If ds.Tables(0).Columns.Count = 0 Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ' Protect the string from sql injection
    Public Function FilterString(ByVal strVal As Object) As String
        ' Empty or Nothing becomes the bare keyword null; otherwise FilterQuote strips characters
        ' and the text is wrapped in quotes, e.g. O'Brien; becomes 'OBrien'. Text that is
        ' literally null in any case also stays unquoted.
        If String.IsNullOrEmpty(strVal) Then strVal = ""
        FilterString = FilterQuote(strVal)
        If FilterString.ToLower <> "null" Then
            FilterString = "'" & FilterString & "'"
        End If
    End Function

    ' Protect the date from sql injection
    Public Function FilterDate(ByVal strVal As Object) As String
        If String.IsNullOrEmpty(strVal) Then strVal = ""
        ' Same steps as FilterString, so the date must already be text in a form the server
        ' accepts; no date parsing or formatting happens here.
        FilterDate = FilterQuote(strVal)
        If FilterDate.ToLower <> "null" Then
            FilterDate = "'" & FilterDate & "'"
        End If
    End Function

    Public Function FilterStringUnicode(ByVal strVal As Object) As String
        FilterStringUnicode = FilterString(strVal)
        If FilterStringUnicode.ToLower <> "null" Then
            ' The N prefix makes SQL Server read the literal as Unicode, e.g. abc becomes N'abc';
            ' a bare null keeps no prefix.
            FilterStringUnicode = "N" & FilterStringUnicode
        End If
    End Function

    ' return the DbResult class from the sql
    Public Function ParseDbResult(ByVal sql As String) As DbResult
        ' Maps the first row of the first result set, so the statement should select code,
        ' message, id and extra in that column order.
        Return ParseDbResult(ExecuteDataTable(sql))
    End Function

    ' return the DbResult class from the Datatable
    Public Function ParseDbResult(ByVal dt As DataTable) As DbResult

        ' No table or no rows yields code "1" with an internal-error message; otherwise columns
        ' are read by position 0 to 3 only as far as they exist, so a one-column result sets only
        ' ErrorCode.
        Dim res As New DbResult
        Try
            If dt Is Nothing Then
                res.ErrorCode = "1"
                res.Msg = "Internal error."
                Return res
            End If

            If dt.Rows.Count = 0 Then
                res.ErrorCode = "1"
                res.Msg = "Internal error."
                Return res
            End If

            If dt.Rows.Count > 0 Then
                res.ErrorCode = dt.Rows(0)(0).ToString
                If dt.Columns.Count > 1 Then
                    res.Msg = dt.Rows(0)(1).ToString
                    If dt.Columns.Count > 2 Then
                        res.Id = dt.Rows(0)(2).ToString
                        If dt.Columns.Count > 3 Then
                            res.Extra = dt.Rows(0)(3).ToString
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors while reading are recorded in SubFunctions.CriticalMsg and the partly filled
            ' result is still returned.
            SubFunctions.CriticalMsg = ex.Message
        End Try
        Return res
    End Function

    ' Protect the string from sql injection
    Public Function FilterQuote(ByVal str As String) As String
        ' Removal runs in order semicolon, double dash, single quote, so -;- first becomes -- and
        ' is then removed too; empty or Nothing returns the text null, which the callers leave
        ' unquoted.
        If Not String.IsNullOrEmpty(str) Then
            FilterQuote = str
            FilterQuote = FilterQuote.Replace(";", "")
            FilterQuote = FilterQuote.Replace("--", "")
            FilterQuote = FilterQuote.Replace("'", "")
        Else
            FilterQuote = "null"
        End If
        Return FilterQuote
    End Function

    ' Return the auto select tag if str1 Equals str2
    Protected Function AutoSelect(str1 As String, str2 As String) As String
        ' Comparison ignores case, so ABC and abc both produce the selected attribute for an HTML
        ' option tag.
        If str1.ToLower.Equals(str2.ToLower) Then
            Return "selected=""selected"""
        Else
            Return ""
        End If
    End Function

    'Sets a string to be a valid auto number+varchar string. The same as FilterString but keeps the comma(,)
    Public Function FilterStringKeepComma(ByVal strVal As String) As String
        ' Does its own stripping on a String instead of calling FilterQuote, with the same
        ' outcome, e.g. 1,2,3 becomes '1,2,3' and empty input becomes bare null.
        FilterStringKeepComma = strVal
        If Not String.IsNullOrEmpty(FilterStringKeepComma) Then
            FilterStringKeepComma = FilterStringKeepComma.Replace(";", "")
            FilterStringKeepComma = FilterStringKeepComma.Replace("--", "")
            FilterStringKeepComma = FilterStringKeepComma.Replace("'", "")
        Else
            FilterStringKeepComma = "null"
        End If
        If FilterStringKeepComma.ToLower <> "null" Then
            FilterStringKeepComma = "'" & FilterStringKeepComma & "'"
        End If
    End Function


    Function GetSingleResult(ByVal sql As String) As String
        Dim ds As DataSet = ExecuteDataset(sql)
        ' Returns an empty string when no rows come back, so that case and a stored empty or
        ' DBNull value look alike to the caller.
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then : Return "" : End If
        Return ds.Tables(0).Rows(0)(0).ToString
    End Function

    Public Function ExecuteDataRow(ByVal sql As String) As DataRow
        Dim ds As DataSet = ExecuteDataset(sql)
        ' Returns Nothing when there are no rows; a returned row still belongs to its table in the
        ' filled DataSet.
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then : Return Nothing : End If
        Return ds.Tables(0).Rows(0)
    End Function

    ' Execute the queries as a transaction and return the result.
    Public Function ExecuteAsBatch(ByVal strSqls As List(Of String)) As DbResult
        Dim Res As New DbResult
        Dim OleDbTran As OleDb.OleDbTransaction = Nothing
        Try
            ' One command bound to the transaction runs the statements in list order; the first
            ' failure skips the rest and rolls back everything already executed.
            OpenConnection()
            Dim SqlCmd As OleDbCommand = Connection.CreateCommand
            ' With ReadCommitted, other sessions see none of these changes until Commit.
            OleDbTran = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
            SqlCmd.Connection = Connection
            SqlCmd.Transaction = OleDbTran

            For Each str As String In strSqls
                SqlCmd.CommandText = str
                SqlCmd.ExecuteNonQuery()
            Next

            ' Success returns code "0"; the Finally block closes the connection on both outcomes.
            OleDbTran.Commit()
            Res.ErrorCode = "0"
            Res.Msg = "Update completed successfully."
            Return Res
        Catch ex As Exception
            SubFunctions.CriticalMsg = ex.Message
            Try
                ' Rollback can fail too, for example when OleDbTran is still Nothing because
                ' opening failed; that error is ignored so the original message reaches the
                ' caller.
                OleDbTran.Rollback()
            Catch ex2 As Exception

            End Try
            ' Failure is returned as code "1" with the exception text instead of being thrown.
            Res.ErrorCode = "1"
            Res.Msg = ex.Message
            Return Res
        Finally
            CloseConnection()
        End Try
    End Function

    ' Return the Xml data
    Function GetXMLData(ByVal sql As String)
        ' Runs the SQL and serializes only the first result set.
        Return GetXMLData(ExecuteDataTable(sql))
    End Function

    Function GetXMLData(ByRef dt As DataTable)
        ' Writes one row element per data row with each column as an attribute, e.g. Name A&B
        ' becomes Name="A&amp;B"; values pass through SecurityElement.Escape, column names are
        ' used as they stand.
        Dim sb As New StringBuilder("<root>")
        For Each r As DataRow In dt.Rows
            sb.Append("<row ")
            For Each c As DataColumn In dt.Columns
                sb.Append(" " & c.ColumnName & "=""" & System.Security.SecurityElement.Escape(r(c).ToString) & """")
            Next
            sb.Append(" />")
        Next
        sb.Append("</root>")
        Return sb.ToString
    End Function

    Public Sub AppendServiceDescription(ByRef dt As DataTable, Optional ByVal colName As String = "ContractServices")
        ' dt must have a ServiceCallID column; the IN list starts with 0 so it is never empty,
        ' e.g. ids 4 and 9 give IN (0,4,9), and one query fetches every description instead of one
        ' per row.
        dt.Columns.Add(colName)
        Dim strSql As String = "0"
        For Each r As DataRow In dt.Rows
            strSql &= "," & r("ServiceCallID").ToString
        Next
        strSql = "SELECT DISTINCT ServiceCallID, ServiceDesc FROM ServiceCallServiceTypes WHERE ServiceCallID IN (" & strSql & ")"
        Dim dt_dsc As DataTable = ExecuteDataTable(strSql)
        For Each r As DataRow In dt.Rows
            ' Rows without a match get an empty string.
            r(colName) = GetDescription(dt_dsc, r("ServiceCallID").ToString)
        Next
        dt_dsc = Nothing
    End Sub

    Private Function GetDescription(ByRef dt As DataTable, ByVal ServiceCallID As String) As String
        ' Filters the prefetched table in memory; ServiceCallID goes into the Select expression
        ' unquoted, so it must be numeric text, and matches A and B are joined as A, B.
        Dim dr As DataRow() = dt.Select("ServiceCallID=" & ServiceCallID)
        GetDescription = ""
        For Each r As DataRow In dr
            GetDescription &= IIf(GetDescription <> "", ", ", "") & r("ServiceDesc").ToString
        Next

    End Function

    Public Function ParseField(ByVal name As String, ByVal value As String) As FieldValue
        ' Used by the insert builders to append the IsChanged field.
        ParseField = New FieldValue
        ParseField.Name = name
        ParseField.Value = value
    End Function

    ''' <summary>
    ''' args is changed in place, so reusing one list adds IsChanged again; fields whose filtered
    ''' value is bare null are left out, e.g. Name Bob and empty Age give INSERT INTO
    ''' [T]([Name],[IsChanged])VALUES('Bob','1').
    ''' </summary>
    Public Function ParseInsert(ByRef args As List(Of FieldValue), ByVal tableName As String, Optional ByVal HasChangedField As Boolean = True) As String
        If HasChangedField Then
            args.Add(ParseField("IsChanged", "1"))
        End If
        Dim sbFieldName As New StringBuilder("INSERT INTO [" & tableName & "](")
        Dim sbFieldVal As New StringBuilder("VALUES(")
        Dim first As Boolean = True
        For Each a In args
            Dim v As String = FilterString(a.Value)
            If v.ToUpper.Equals("NULL") Then : Continue For : End If
            sbFieldName.Append(IIf(first, "", ",") & "[" & a.Name & "]")
            sbFieldVal.Append(IIf(first, "", ",") & v)
            first = False
        Next
        sbFieldName.Append(")")
        sbFieldVal.Append(")")
        Return sbFieldName.ToString & sbFieldVal.ToString
    End Function

    ''' <summary>
    ''' Values go in verbatim, so the caller must supply ready literals such as 'text' or 5; only
    ''' Nothing or null is skipped, and IsChanged, off by default, is added as unquoted 1.
    ''' </summary>
    Public Function ParseInsertDirect(ByRef args As List(Of FieldValue), ByVal tableName As String, Optional ByVal HasChangedField As Boolean = False) As String
        If HasChangedField Then
            args.Add(ParseField("IsChanged", "1"))
        End If
        Dim sbFieldName As New StringBuilder("INSERT INTO [" & tableName & "](")
        Dim sbFieldVal As New StringBuilder("VALUES(")
        Dim first As Boolean = True
        For Each a In args
            Dim v As String = a.Value
            If v Is Nothing OrElse v.ToUpper.Equals("NULL") Then : Continue For : End If
            sbFieldName.Append(IIf(first, "", ",") & "[" & a.Name & "]")
            sbFieldVal.Append(IIf(first, "", ",") & v)
            first = False
        Next
        sbFieldName.Append(")")
        sbFieldVal.Append(")")
        Return sbFieldName.ToString & sbFieldVal.ToString
    End Function

    Public Shared Sub AddEditDeleteLink(idField As String, ByRef dt As DataTable, type As LinkType, Optional ByVal customLink As String = "")
        Dim linkhtml As String = ""
        If type = LinkType.EditOnly Or type = LinkType.Both Then
            linkhtml = "<a class=""editLink"" onclick=""OpenEdit('@id');"">Edit</a>"
        End If

        If type = LinkType.DeleteOnly Or type = LinkType.Both Then
            linkhtml &= "<a class=""deleteLink"" onclick=""OpenDelete('@id');"">Delete</a>"
        End If

        linkhtml &= customLink

        dt.Columns.Add("Link")
        For Each r As DataRow In dt.Rows
            r("Link") = linkhtml.Replace("@id", r(idField))
        Next
    End Sub

    ''' <summary>
    ''' Every row gets Edit, Delete and Print links keyed by QuoteID; Edit With Wizard is added only
    ''' when WizardQuoteID equals QuoteID as text, e.g. 12 and 12.
    ''' </summary>
    Public Shared Sub AddEditDeleteLinkForQuoteGrid(ByRef dt As DataTable)
        Dim editField As String = "QuoteID"
        Dim wizardField As String = "WizardQuoteID"
        Dim linkhtml As String = ""


        Dim linkhtmlPrint As String = "<a class=""customLink"" onclick=""PrintQuote('@id');"">Print</a>"

        linkhtml = "<a class=""editLink"" onclick=""OpenEdit('@id');"">Edit</a>"

        linkhtml &= "<a class=""deleteLink"" onclick=""OpenDelete('@id');"">Delete</a>"
        linkhtml &= linkhtmlPrint

        dt.Columns.Add("Link")
        For Each r As DataRow In dt.Rows
            ' Copied per row so the wizard link never carries over to later rows.
            Dim custlink As String = linkhtml
            If r(wizardField).ToString.Equals(r(editField).ToString) Then
                custlink &= "<a class=""customLink"" onclick=""OpenWizard('@id');"">Edit With Wizard</a>"
            End If
            r("Link") = custlink.Replace("@id", r(editField))
        Next
    End Sub

End Class
