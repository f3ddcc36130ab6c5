Imports System.Data.OleDb
Imports System.Text


Public Class Dao
    Public Connection As OleDbConnection = Nothing

    ''' <summary>
    ''' Each instance gets its own connection object from Init, and every query method below opens
    ''' and closes that same object.
    ''' </summary>
    Public Sub New()
        Call Init()
    End Sub

    Private Sub Init()
        ' The connection is only created here and not opened; OpenConnection must run before any
        ' command uses it.
        Connection = New OleDbConnection(GetConnectionString(""))
    End Sub


    ''' <summary>
    ''' Closes an already open connection before opening it again, so each call starts from a fresh
    ''' open. An exception does not propagate: its message goes into CriticalMsg and the caller
    ''' continues with a closed connection.
    ''' </summary>
    Public Sub OpenConnection()
        Try
            If Connection.State = System.Data.ConnectionState.Open Then Connection.Close()
            Connection.Open()
        Catch ex As Exception
            CriticalMsg = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Errors while closing go into CriticalMsg instead of being thrown, so this can be called from
    ''' Finally blocks.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            If Connection.State = System.Data.ConnectionState.Open Then Connection.Close()
        Catch ex As Exception
            CriticalMsg = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds an OLE DB connection string for SQL Server, taking the password and server address
    ''' from the application settings.
    ''' </summary>
    Public Shared Function GetConnectionString(ByVal StrDB As String) As String

        Dim connectStr As String = "Provider=SQLOLEDB.1;Persist Security Info=False;User ID=sa;pwd=" & My.Settings.Password & ";Initial Catalog=SolmeLin_Site;Data Source=" & My.Settings.ServerAddress
        Return connectStr
    End Function

    ''' <summary>
    ''' Opens, fills and closes around a single adapter, and closes again in Finally so the
    ''' connection is released on failure. The returned DataSet is never Nothing, but it holds no
    ''' tables when the query failed or returned no result set.
    ''' </summary>
    Public Function ExecuteDataset(ByVal sql As String) As DataSet
        Dim ds As New DataSet()
        Dim da As OleDbDataAdapter = Nothing
        Try
            OpenConnection()
            da = New OleDbDataAdapter(sql, Connection)
            da.Fill(ds)
            da.Dispose()
            CloseConnection()
        Catch ex As Exception
            ' Keeps an earlier message, such as one set by a failed OpenConnection, rather than
            ' overwriting it with the follow-on Fill error.
            If CriticalMsg = "" Then CriticalMsg = ex.Message
        Finally
            da = Nothing
            CloseConnection()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Returns only the first result set, or Nothing when there is no table or the table has no
    ''' columns, for example after a plain UPDATE.
    ''' </summary>
    Public Function ExecuteDataTable(ByVal sql As String) As DataTable
        Try

            Dim ds As DataSet = ExecuteDataset(sql)
            ' The non-short-circuit Or still reads ds.Tables, which is safe because ExecuteDataset
            ' never returns Nothing.
            If ds Is Nothing Or ds.Tables.Count = 0 Then
                Return Nothing
            End If

            If ds.Tables(0).Columns.Count = 0 Then
                Return Nothing
            End If
            Return ds.Tables(0)
        Catch ex As Exception
            CriticalMsg = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Strips characters through FilterQuote, then wraps the result in single quotes. For example,
    ''' "O'Brien; --x" becomes "OBrien x" and then "'OBrien x'". Nothing, an empty string, or the
    ''' text null in any case comes back as the bare word null, so it can go into SQL unquoted.
    ''' </summary>
    Public Function FilterString(ByVal strVal As Object) As String
        Try
            If String.IsNullOrEmpty(strVal) Then
                strVal = ""
            End If

            Dim strNew = FilterQuote(strVal)
            If strNew.ToLower() <> "null" Then
                strNew = "'" & strNew & "'"
            End If

            Return strNew
        Catch ex As Exception
            CriticalMsg = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Applies the same stripping and quoting as FilterString and treats the value purely as text.
    ''' </summary>
    Public Function FilterDate(ByVal strVal As Object) As String
        Try
            If String.IsNullOrEmpty(strVal) Then
                strVal = ""
            End If

            Dim strNew = FilterQuote(strVal)
            If strNew.ToLower() <> "null" Then
                strNew = "'" & strNew & "'"
            End If

            Return strNew
        Catch ex As Exception
            CriticalMsg = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Prefixes N for a Unicode literal, turning 'abc' into N'abc', while null stays bare.
    ''' </summary>
    Public Function FilterStringUnicode(ByVal strVal As Object) As String
        Try
            Dim strNew = FilterString(strVal)
            If strNew.ToLower() <> "null" Then
                strNew = "N" & strNew
            End If
            Return strNew
        Catch ex As Exception
            CriticalMsg = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the query and maps its first row through the DataTable overload below.
    ''' </summary>
    Public Function ParseDbResult(ByVal sql As String) As DbResult
        Return ParseDbResult(ExecuteDataTable(sql))
    End Function

    ''' <summary>
    ''' Expects a status row whose columns are, in order, error code, message, id and extra. Missing
    ''' trailing columns keep their DbResult defaults. A missing table or zero rows gives code "1"
    ''' and "Internal error.".
    ''' </summary>
    Public Function ParseDbResult(ByVal dt As DataTable) As DbResult
        Dim dbResultArg As New DbResult()

        Try
            If dt Is Nothing Then
                dbResultArg.ErrorCode = "1"
                dbResultArg.Msg = "Internal error."
            ElseIf dt.Rows.Count = 0 Then
                dbResultArg.ErrorCode = "1"
                dbResultArg.Msg = "Internal error."
            Else
                If dt.Rows.Count > 0 Then
                    dbResultArg.ErrorCode = dt.Rows(0)(0).ToString()

                    If dt.Columns.Count > 1 Then
                        dbResultArg.Msg = dt.Rows(0)(1).ToString()
                        If dt.Columns.Count > 2 Then
                            dbResultArg.Id = dt.Rows(0)(2).ToString()
                            If dt.Columns.Count > 3 Then
                                dbResultArg.Extra = dt.Rows(0)(3).ToString()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            CriticalMsg = ex.Message
        End Try

        Return dbResultArg
    End Function

#Region "old sql"


    ''' <summary>
    ''' Removes semicolons, double dashes and single quotes from the text. An empty input or Nothing
    ''' returns the word null.
    ''' </summary>
    Public Function FilterQuote(str As String) As String
        If Not String.IsNullOrEmpty(str) Then
            str = str.Replace(";", "")
            str = str.Replace("--", "")
            str = str.Replace("'", "")
        Else
            str = "null"
        End If
        Return str
    End Function

    ''' <summary>
    ''' Compares the two strings case-insensitively and returns an HTML selected attribute for a
    ''' matching option element, or an empty string otherwise.
    ''' </summary>
    Protected Function AutoSelect(str1 As String, str2 As String) As String
        If str1.ToLower() = str2.ToLower() Then
            Return "selected=""selected"""
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Same stripping and quoting as FilterString, but it takes a String directly.
    ''' </summary>
    Public Function FilterStringKeepComma(strVal As String) As String
        Dim strNew As String = strVal
        If Not String.IsNullOrEmpty(strNew) Then
            strNew = strNew.Replace(";", "")
            strNew = strNew.Replace("--", "")
            strNew = strNew.Replace("'", "")
        Else
            strNew = "null"
        End If

        If strNew.ToLower() <> "null" Then
            strNew = "'" & strNew & "'"
        End If

        Return strNew
    End Function


    ''' <summary>
    ''' Returns the first cell as text, or "" when the query produced no table or no rows.
    ''' </summary>
    Public Function GetSingleResult(sql As String) As String
        Dim ds As DataSet = ExecuteDataset(sql)
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Return ""
        Else
            Return ds.Tables(0).Rows(0)(0).ToString()
        End If
    End Function

    ''' <summary>
    ''' Returns the first row, or Nothing when no rows came back.
    ''' </summary>
    Public Function ExecuteDataRow(sql As String) As DataRow
        Dim ds As DataSet = ExecuteDataset(sql)
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Return Nothing
        Else
            Return ds.Tables(0).Rows(0)
        End If
    End Function


    ''' <summary>
    ''' Runs every statement on one command inside a single ReadCommitted transaction. One failure
    ''' rolls back all of them, and the result carries code "1" with the exception message. Success
    ''' gives code "0".
    ''' </summary>
    Public Function ExecuteAsBatch(strSqls As List(Of String)) As DbResult
        Dim dbResultArg As New DbResult()
        Dim tran As OleDbTransaction = Nothing

        Try
            OpenConnection()
            Dim cmd As OleDbCommand = Connection.CreateCommand()
            tran = Connection.BeginTransaction(Data.IsolationLevel.ReadCommitted)
            cmd.Connection = Connection
            cmd.Transaction = tran
            For Each str As String In strSqls
                cmd.CommandText = str
                cmd.ExecuteNonQuery()
            Next


            tran.Commit()
            dbResultArg.ErrorCode = "0"
            dbResultArg.Msg = "Update completed successfully."
            Return dbResultArg
        Catch ex As Exception
            ' tran can still be Nothing if the failure happened before BeginTransaction, so
            ' rollback errors are caught and ignored here.
            Try
                tran.Rollback()
            Catch exRoll As Exception

            End Try
            dbResultArg.ErrorCode = "1"
            dbResultArg.Msg = ex.Message
            Return dbResultArg
        Finally
            CloseConnection()
        End Try
    End Function

    Public Function GetXMLData(sql As String)
        Return GetXMLData(ExecuteDataTable(sql))

    End Function

    ''' <summary>
    ''' Returns an XML string with one row element per DataRow and one attribute per column. For
    ''' example, columns Id and Name with values 1 and "A&amp;B" give &lt;row  Id="1"
    ''' Name="A&amp;amp;B" /&gt;. Only values are escaped; column names are used as attribute names
    ''' unchanged.
    ''' </summary>
    Public Function GetXMLData(ByRef dt As DataTable)
        If dt Is Nothing Then Return Nothing
        Dim strBuilder As New StringBuilder("<root>")
        For Each dr As DataRow In dt.Rows
            strBuilder.Append("<row ")

            For Each col As DataColumn In dt.Columns
                strBuilder.Append(" " & col.ColumnName & "=""" & System.Security.SecurityElement.Escape(dr(col).ToString()) & """")
            Next

            strBuilder.Append(" />")
        Next

        strBuilder.Append("</root>")

        Return strBuilder.ToString()
    End Function


    ''' <summary>
    ''' Adds a text column and fills it with each row's service descriptions. All descriptions are
    ''' fetched in one query and then matched per row in memory.
    ''' </summary>
    Public Sub AppendServiceDescription(ByRef dt As DataTable, Optional colName As String = "ContractServices")
        dt.Columns.Add(colName)

        ' Starting the list with 0 keeps the IN clause valid when dt has no rows. Rows with
        ' ServiceCallID 5 and 7 give "0,5,7".
        Dim strCallID As String = "0"
        For Each dr As DataRow In dt.Rows
            strCallID += "," & dr("ServiceCallID").ToString()
        Next
        Dim sql As String = "SELECT DISTINCT ServiceCallID, ServiceDesc FROM ServiceCallServiceTypes WHERE ServiceCallID IN (" & strCallID & ")"
        Dim dtService As DataTable = ExecuteDataTable(sql)

        For Each dr As DataRow In dt.Rows
            dr(colName) = GetDescription(dtService, dr("ServiceCallID").ToString())
        Next
        dtService = Nothing
    End Sub

    ''' <summary>
    ''' Joins the matching ServiceDesc values with ", ". For example, Repair and Install give
    ''' "Repair, Install", and no match gives "".
    ''' </summary>
    Private Function GetDescription(ByRef dt As DataTable, ServiceCallID As String) As String
        Dim dr As DataRow() = dt.Select("ServiceCallID=" & ServiceCallID)
        Dim strDesc = ""
        For Each row As DataRow In dr
            strDesc = strDesc & If(strDesc <> "", ", ", "") & row("ServiceDesc").ToString()
        Next
        Return strDesc
    End Function

#End Region

#Region "Sql support"


    Public Function ParseField(name As String, value As String) As FieldValue
        Dim f As New FieldValue()
        f.Name = name
        f.Value = value

        Return f
    End Function


    ''' <summary>
    ''' Appends IsChanged=1 to the caller's list itself, since the list object is modified, and
    ''' quotes each value through FilterString. Fields whose value filters to null are left out
    ''' entirely. For example, Name="Bob" and Note="" into Customers give INSERT INTO
    ''' [Customers]([Name],[IsChanged])VALUES('Bob','1').
    ''' </summary>
    Public Function ParseInsert(ByRef args As List(Of FieldValue), tableName As String, Optional HasChangedField As Boolean = True) As String
        If HasChangedField Then args.Add(ParseField("IsChanged", "1"))

        Dim sqlField As New StringBuilder("INSERT INTO [" & tableName & "](")
        Dim sqlValue As New StringBuilder("VALUES(")

        Dim IsFirst As Boolean = True
        For Each f As FieldValue In args
            Dim str As String = FilterString(f.Value)
            ' Skipping the field lets the column take its database default instead of an explicit
            ' NULL.
            If (str.ToUpper().Equals("NULL")) Then
                Continue For
            End If

            sqlField.Append(IIf(IsFirst, "", ",") & "[" & f.Name & "]")
            sqlValue.Append(IIf(IsFirst, "", ",") & str)
            IsFirst = False
        Next
        sqlField.Append(")")
        sqlValue.Append(")")

        Return sqlField.ToString() & sqlValue.ToString()
    End Function

    ''' <summary>
    ''' Values are inserted verbatim, so the caller supplies any quoting. For example, Qty="5" and
    ''' Name="'Bob'" give ([Qty],[Name])VALUES(5,'Bob'). Nothing or NULL values are skipped, and
    ''' IsChanged is added only when requested.
    ''' </summary>
    Public Function ParseInsertDirect(ByRef args As List(Of FieldValue), tableName As String, Optional HasChangedField As Boolean = False) As String
        If HasChangedField Then args.Add(ParseField("IsChanged", "1"))

        Dim sqlField As New StringBuilder("INSERT INTO [" & tableName & "](")
        Dim sqlValue As New StringBuilder("VALUES(")

        Dim IsFirst As Boolean = True
        For Each f As FieldValue In args
            Dim str As String = f.Value
            If (str Is Nothing OrElse str.ToUpper().Equals("NULL")) Then
                Continue For
            End If

            sqlField.Append(IIf(IsFirst, "", ",") & "[" & f.Name & "]")
            sqlValue.Append(IIf(IsFirst, "", ",") & str)
            IsFirst = False
        Next
        sqlField.Append(")")
        sqlValue.Append(")")

        Return sqlField.ToString() & sqlValue.ToString()
    End Function


#End Region


#Region "Grid"

    Public Shared Sub AddEditDeleteLink(idField As String, ByRef dt As DataTable, type As LinkType, Optional customLink As String = "")
        Dim strEditDelete As String = ""
        If type = LinkType.EditOnly Or type = LinkType.Both Then
            strEditDelete = "<a class=""editLink"" onclick=""OpenEdit('@id');"">Edit</a>"
        End If

        If type = LinkType.DeleteOnly Or type = LinkType.Both Then
            strEditDelete += "<a class=""deleteLink"" onclick=""OpenDelete('@id');"">Delete</a>"
        End If

        strEditDelete += customLink

        dt.Columns.Add("Link")
        For Each dr As DataRow In dt.Rows
            dr("Link") = strEditDelete.Replace("@id", dr(idField))
        Next
    End Sub


    ''' <summary>
    ''' Every row gets Edit, Delete and Print links. Edit With Wizard is added only when
    ''' WizardQuoteID equals QuoteID as text, so dt must contain both columns.
    ''' </summary>
    Public Shared Sub AddEditDeleteLinkForQuoteGrid(ByRef dt As DataTable)
        Dim idField As String = "QuoteID"
        Dim refVal As String = "WizardQuoteID"

        Dim strEditDelete As String = ""
        Dim strCustom As String = "<a class=""customLink"" onclick=""PrintQuote('@id');"">Print</a>"

        strEditDelete = "<a class=""editLink"" onclick=""OpenEdit('@id');"">Edit</a>"
        strEditDelete += "<a class=""deleteLink"" onclick=""OpenDelete('@id');"">Delete</a>"
        strEditDelete += strCustom

        Dim strRow As String
        dt.Columns.Add("Link")
        For Each dr As DataRow In dt.Rows
            ' Resetting from the shared template each row keeps the wizard link from carrying over
            ' to later rows.
            strRow = strEditDelete
            If (dr(refVal).ToString().Equals(dr(idField).ToString())) Then
                strRow += "<a class=""customLink"" onclick=""OpenWizard('@id');"">Edit With Wizard</a>"
            End If

            dr("Link") = strRow.Replace("@id", dr(idField))
        Next
    End Sub

#End Region

End Class

Public Class FieldValue
    Public Name As String
    Public Value As String
End Class

Public Class DbResult
    Public ErrorCode As String
    Public Msg As String
    Public Id As String
    Public Extra As String

    ''' <summary>
    ''' A new result starts as a failure, so any path that never sets it reports "1" and "Internal
    ''' error.".
    ''' </summary>
    Public Sub New()
        Extra = ""
        ErrorCode = "1"
        Id = ""
        Msg = "Internal error."
    End Sub

    Public Sub New(_errorCode As String, _msg As String, _id As String)
        Me.ErrorCode = _errorCode
        Me.Msg = _msg
        Me.Id = _id
        Extra = ""
    End Sub

    ''' <summary>
    ''' Leaves Extra unchanged.
    ''' </summary>
    Public Sub SetError(ErrorCodeValue As String, MsgValue As String, IdValue As String)
        ErrorCode = ErrorCodeValue
        Msg = MsgValue
        Id = IdValue
    End Sub
End Class
