''' <summary>
''' Tests what the form shows when it opens and on Refresh. That covers the server status at the end
''' of LblDate, today's date in TxtDate, and, in LstMember, the BillStatement inquiries for the date
''' in TxtDate, newest first.
''' </summary>
Public Class StartTests
    Private Shared Function Listed(form As Services) As String()
        Dim list As ListView = form.Controls("LstMember")
        ' Each row becomes its subitem texts joined by "|", so an empty reply shows as a trailing
        ' "|".
        Return list.Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray()
    End Function

    Private Shared Sub AddInquiries()
        Clear()
        Run("INSERT INTO BillStatement(SN,CusID,Mobile,Request,Message_Reply,Date) VALUES (1,7,'9841000001','BILL 7','...','" & Today & "')",
            "INSERT INTO BillStatement(SN,CusID,Mobile,Request,Message_Reply,Date) VALUES (2,8,'9841000002','BILL 8',NULL,'" & Today & "')",
            "INSERT INTO BillStatement(SN,CusID,Mobile,Request,Message_Reply,Date) VALUES (3,9,'9841000003','BILL 9','...','2026/01/02')")
    End Sub

    <Fact>
    Public Sub Start_ListsTodaysInquiriesNewestFirst()
        AddInquiries()
        Using form As Services = Open()
            Assert.EndsWith("[Server connected.]", form.LblDate.Text)
            Assert.Equal(Today, form.TxtDate.Text)
            Assert.Equal({"2|8|9841000002|BILL 8|", "1|7|9841000001|BILL 7|..."}, Listed(form))
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithoutTheServer_SaysNotConnected()
        Dim settings = Global.EvdeRio.My.MySettings.Default
        ' A wrong password in the settings keeps the form from connecting. Reload in Finally puts
        ' the saved settings back so later tests connect again.
        settings("Password") = "not-the-password"
        Try
            Using form As Services = Open()
                Assert.EndsWith("[Server not connected.]", form.LblDate.Text)
            End Using
        Finally
            settings.Reload()
        End Try
    End Sub

    <Fact>
    Public Sub Refresh_ListsTheTypedDate()
        AddInquiries()
        Using form As Services = Open()
            form.TxtDate.Text = "2026/01/02"
            form.CmdRefresh.PerformClick()
            Assert.Equal({"3|9|9841000003|BILL 9|..."}, Listed(form))
        End Using
    End Sub
End Class
