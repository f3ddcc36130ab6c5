''' <summary>
''' Tests that Tick turns today's payments in SmsInfo into SMS_OUT rows only while the gateway
''' balance is above 100. TickWithBalance seeds customer 21's settings, two customers and three
''' payments, ticks once and returns each payment's Sent flag as XML.
''' </summary>
Public Class PaymentSmsTests
    ' NetSMS customer 21 sends SMS with the given gateway balance; two payments today (a good and a bad mobile) and one past.
    Private Shared Function TickWithBalance(balance As Integer) As String
        Clear()
        Run("INSERT INTO NetSMS(Customer_ID,SendSMS) VALUES (21,1)",
            "INSERT INTO Parewa_sms.DATABASE_SETTING(Customer_ID,Database_Name,Send_By,BalDue) VALUES (21,'SolmeLin_Site','Sample Water'," & balance & ")",
            "INSERT INTO CustomerInfo(SN,DName,Phone) VALUES (1,'ram sharma','9841000001'),(2,'sita rai','9941000002')",
            "INSERT INTO SmsInfo(SN,CID,Msg,Date,Paid) VALUES (1,1,'Received your payment of Rs.','" & Today & "',1500),(2,2,'Received','" & Today & "',10),(3,1,'Received','2026/01/01',10)")
        Using form As Services = Open()
            Tick(form)
        End Using
        Return New Dao().GetXMLData("SELECT SN,Sent FROM SmsInfo ORDER BY SN")
    End Function

    <Fact>
    Public Sub Tick_QueuesTodaysPaymentSmsToAValidMobile()
        ' Only payment 1, the one made today to the good mobile, is marked sent.
        Assert.Equal("<root><row  SN=""1"" Sent=""1"" /><row  SN=""2"" Sent=""0"" /><row  SN=""3"" Sent=""0"" /></root>", TickWithBalance(500))
        Dim sms As DataRow = New NextDAO().ExecuteDataRow("SELECT * FROM SMS_OUT")
        Assert.Equal("9841000001", sms("Mobile_Number"))
        ' The message is upper-cased, Paid 1500 gets two decimals, and today's BS date uses / in
        ' place of the ÷ that GetADToBS gives, all signed with Send_By.
        Assert.Equal("DEAR RAM SHARMA" & vbCrLf & "RECEIVED YOUR PAYMENT OF RS. 1500.00 ON " & New BSUtility().GetADToBS(Now).Replace("÷", "/") & vbCrLf & "THANK YOU!" & vbCrLf & "-Sample Water", sms("SMS_Message"))
        Assert.Equal({21, 0, 0}, {sms("Customer_ID"), sms("RNO"), sms("Sent_Status")})
    End Sub

    <Fact>
    Public Sub Tick_HoldsSmsWhileTheBalanceIs100OrLess()
        Assert.Equal("<root><row  SN=""1"" Sent=""0"" /><row  SN=""2"" Sent=""0"" /><row  SN=""3"" Sent=""0"" /></root>", TickWithBalance(100))
        Assert.Equal("0", New NextDAO().GetSingleResult("SELECT COUNT(*) FROM SMS_OUT"))
    End Sub
End Class
