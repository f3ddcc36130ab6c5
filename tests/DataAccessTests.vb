''' <summary>
''' Runs Dao and NextDAO against the database, and several tests loop over both through late-bound
''' Object calls to show that they agree. The tests cover inserts built from FieldValue lists, one
''' batch rolled back whole on failure, how each class reports errors, and reading a result row into
''' a DbResult. They also cover the quoting filters, XML output and the HTML link columns added to
''' grids.
''' </summary>
Public Class DataAccessTests
    Private Shared Function Descriptions() As String
        ' Reads ServiceCallIDs 5 and 6, lets AppendServiceDescription fill ContractServices, and
        ' joins the two values with "|". A result of "|" alone means neither ID has any service.
        Dim dt As DataTable = New Dao().ExecuteDataTable("SELECT 5 AS ServiceCallID UNION SELECT 6")
        Call New Dao().AppendServiceDescription(dt)
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) r("ContractServices")))
    End Function

    <Fact>
    Public Sub GeneratedInserts_RunInOneBatch()
        Clear()
        Dim dao As New Dao
        ' The empty Note is left out of the SQL. Passing False keeps ParseInsert from adding the
        ' IsChanged column, which the call at the end of this test adds by default.
        Dim first As New List(Of FieldValue) From {dao.ParseField("ServiceCallID", "5"), dao.ParseField("ServiceDesc", "Pipe repair"), dao.ParseField("Note", "")}
        ' This value is already quoted, yet it is stored without quotes, so ParseInsertDirect puts
        ' it into the SQL as given, while ParseInsert quotes values itself.
        Dim second As New List(Of FieldValue) From {dao.ParseField("ServiceCallID", "5"), dao.ParseField("ServiceDesc", "'Meter check'")}
        Dim sqls As New List(Of String) From {dao.ParseInsert(first, "ServiceCallServiceTypes", False), dao.ParseInsertDirect(second, "ServiceCallServiceTypes")}
        Assert.Equal("INSERT INTO [ServiceCallServiceTypes]([ServiceCallID],[ServiceDesc])VALUES('5','Pipe repair')", sqls(0))
        Dim res As DbResult = dao.ExecuteAsBatch(sqls)
        Assert.Equal({"0", "Update completed successfully."}, {res.ErrorCode, res.Msg})
        Assert.Equal("Pipe repair, Meter check|", Descriptions())
        Assert.Equal("INSERT INTO [T]([A],[IsChanged])VALUES('1','1')", dao.ParseInsert(New List(Of FieldValue) From {dao.ParseField("A", "1")}, "T"))

        Dim nextDao As New NextDAO
        Dim setting As New List(Of FieldValue) From {nextDao.ParseField("Customer_ID", "5"), nextDao.ParseField("Send_By", "Sample Water")}
        res = nextDao.ExecuteAsBatch(New List(Of String) From {nextDao.ParseInsert(setting, "DATABASE_SETTING", False), "UPDATE DATABASE_SETTING SET BalDue=7"})
        Assert.Equal("0", res.ErrorCode)
        ' BalDue comes back as 7.00, and each row is one element whose attributes follow the
        ' selected columns in order.
        Assert.Equal("<root><row  Customer_ID=""5"" Send_By=""Sample Water"" BalDue=""7.00"" /></root>", nextDao.GetXMLData("SELECT Customer_ID,Send_By,BalDue FROM DATABASE_SETTING"))
    End Sub

    <Fact>
    Public Sub FailedBatch_RollsBackAll()
        For Each dao As Object In {New Dao, New NextDAO}
            Clear()
            ' The first insert is valid on its own, and Descriptions giving "|" afterwards shows
            ' that the failure of the second undid it too.
            Dim res As DbResult = dao.ExecuteAsBatch(New List(Of String) From {"INSERT INTO SolmeLin_Site.ServiceCallServiceTypes VALUES (5,'Pipe repair')", "INSERT INTO NoSuchTable VALUES (1)"})
            Assert.Equal("1", res.ErrorCode)
            Assert.Contains("NoSuchTable", res.Msg, StringComparison.OrdinalIgnoreCase)
            Assert.Equal("|", Descriptions())
        Next
    End Sub

    <Fact>
    Public Sub Errors_DaoKeepsTheMessage_NextDAOThrows()
        Clear()
        ' Dao returns Nothing instead of throwing and leaves the database's message, naming the
        ' table, in CriticalMsg.
        Assert.Null(New Dao().ExecuteDataTable("SELECT * FROM NoSuchTable"))
        Assert.Null(New Dao().GetXMLData("SELECT * FROM NoSuchTable"))
        Assert.Contains("nosuchtable", CriticalMsg, StringComparison.OrdinalIgnoreCase)
        Assert.ThrowsAny(Of Exception)(Function() New NextDAO().ExecuteDataTable("SELECT * FROM NoSuchTable"))
        ' CriticalMsg is cleared so the next check sees only what TestConnection writes;
        ' TestConnection reports the bad catalog there rather than throwing.
        CriticalMsg = ""
        Call New NextDAO().TestConnection("SQL", NextDAO.GetConnectionString("NoSuchCatalog"))
        Assert.Contains("NoSuchCatalog", CriticalMsg, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub ParseDbResult_ReadsCodeMessageIdAndExtra()
        For Each dao As Object In {New Dao, New NextDAO}
            ' Columns one to four map to ErrorCode, Msg, Id and Extra, and a query with no rows
            ' gives code 1 with "Internal error.".
            Dim res As DbResult = dao.ParseDbResult("SELECT '0','Saved','42','x'")
            Assert.Equal({"0", "Saved", "42", "x"}, {res.ErrorCode, res.Msg, res.Id, res.Extra})
            res = dao.ParseDbResult("SELECT 1 FROM DATABASE_SETTING WHERE 1=0")
            Assert.Equal({"1", "Internal error."}, {res.ErrorCode, res.Msg})
        Next
    End Sub

    <Fact>
    Public Sub Filters_QuoteAndStripInjection()
        For Each dao As Object In {New Dao, New NextDAO}
            ' FilterString drops the apostrophe, the semicolon and the double dash before quoting,
            ' and empty input gives the unquoted SQL keyword null.
            Assert.Equal("'its x'", dao.FilterString("it's; --x"))
            Assert.Equal("null", dao.FilterString(""))
            Assert.Equal("2026/12/15", dao.GetSingleResult("SELECT " & dao.FilterDate("2026/12/15")))
            Assert.Equal("N'राम'", dao.FilterStringUnicode("राम"))
            Assert.Equal("null", dao.FilterStringUnicode(Nothing))
            Assert.Equal("'a,b'", dao.FilterStringKeepComma("a,b;'"))
        Next
    End Sub

    <Fact>
    Public Sub XmlData_EscapesValues()
        For Each dao As Object In {New Dao, New NextDAO}
            Assert.Equal("<root><row  X=""a &amp; &lt;b&gt; &quot;c&quot;"" /></root>", dao.GetXMLData("SELECT 'a & <b> ""c""' AS X"))
        Next
    End Sub

    <Fact>
    Public Sub Links_FollowTheLinkTypeAndTheWizardQuote()
        Dim dt As New DataTable
        dt.Columns.Add("QuoteID")
        dt.Columns.Add("WizardQuoteID")
        dt.Rows.Add("7", "7")
        dt.Rows.Add("8", "")
        Dim edit = "<a class=""editLink"" onclick=""OpenEdit('@id');"">Edit</a>"
        Dim delete = "<a class=""deleteLink"" onclick=""OpenDelete('@id');"">Delete</a>"
        Dim print = "<a class=""customLink"" onclick=""PrintQuote('@id');"">Print</a>"
        Dim wizard = "<a class=""customLink"" onclick=""OpenWizard('@id');"">Edit With Wizard</a>"
        Dim quoteGrid As DataTable = dt.Copy()
        ' Row 7 has a WizardQuoteID and gets the wizard link after edit, delete and print, while
        ' row 8, with an empty one, does not.
        Dao.AddEditDeleteLinkForQuoteGrid(quoteGrid)
        Assert.Equal({(edit & delete & print & wizard).Replace("@id", "7"), (edit & delete & print).Replace("@id", "8")}, quoteGrid.Rows.Cast(Of DataRow).Select(Function(r) r("Link")))
        For Each type As LinkType In {LinkType.EditOnly, LinkType.DeleteOnly, LinkType.Both}
            Dim grid As DataTable = dt.Copy()
            ' For each LinkType, row 8's Link keeps edit, delete or both, in that order, with the
            ' given extra link always last.
            NextDAO.AddEditDeleteLink("QuoteID", grid, type, print)
            Assert.Equal(If(type = LinkType.DeleteOnly, "", edit.Replace("@id", "8")) & If(type = LinkType.EditOnly, "", delete.Replace("@id", "8")) & print.Replace("@id", "8"), grid.Rows(1)("Link"))
        Next
    End Sub
End Class
