''' <summary>
''' Tests the bill lines and inquiry replies built for customer 1, each line reading serial~BS
''' date~units~amount~fine~total, with the opening as serial 0. Customer rebuilds the tables with an
''' LF row and the given GF tiers, Bill adds a bill, and Lines splits GetSolmeLinBill's reply on
''' CRLF. The tests trace how the tier for a bill's age, the Adis discount on amounts the advance
''' covers, the tariff minimum and the stop date together set each fine.
''' </summary>
Public Class BillReplyTests
    ' Customer 1, with fines counted to the LF stop date 2083÷08÷15 and the given GF tiers (Daysfrom, Daysto, fPcnt).
    Private Shared Sub Customer(tiers As String, Optional adis As Integer = 2, Optional doa As Integer = 0, Optional customerType As Integer = 1, Optional minimum As Integer = 0)
        Clear()
        ' Replacing each ")" with ",'GF')" turns "(0,30,2)" into "(0,30,2,'GF')", so every tier
        ' row is inserted with Status GF.
        Run("INSERT INTO CustomerInfo(SN,DName,Phone,MtrNo,AID,RDate,HouseNo,OpFrom,TID,Ctype,Minimum) VALUES (1,'ram sharma','9841000001','M-11','3','12','45','2083÷01÷01',4," & customerType & "," & minimum & ")",
            "INSERT INTO CustomerInfo(SN,DName,MtrNo,AID,RDate,HouseNo,TID) VALUES (2,'sita rai','M-12','3','12','46',4)",
            "INSERT INTO tblfinerate(Status,Adis,DOA,StopP,StopFrom) VALUES ('LF'," & adis & "," & doa & ",1,'2083÷08÷15')",
            "INSERT INTO tblfinerate(Daysfrom,Daysto,fPcnt,Status) VALUES " & tiers.Replace(")", ",'GF')"),
            "INSERT INTO MinimumSetting(TID,Rs,Prs,BRs,GRs) VALUES (4,100,200,300,400)")
    End Sub

    ' A bill of customer 1: serial, BS date, units used, amount.
    Private Shared Function Bill(sn As Integer, tDate As String, units As Integer, total As Integer) As String
        ' CurrNum is PreNum 100 plus units, and the units column of the reply shows that
        ' difference.
        Return "INSERT INTO Billings(SN,CID,tDate,PreNum,CurrNum,Total,Status) VALUES (" & sn & ",1,'" & tDate & "',100," & 100 + units & "," & total & ",'Billing')"
    End Function

    Private Shared Function Lines() As String()
        Return GetSolmeLinBill(1).Split({vbCrLf}, StringSplitOptions.None)
    End Function

    <Fact>
    Public Sub Tick_AnswersInquiries()
        Customer("(0,30,2),(30,60,5),(60,120,10)")
        Run("INSERT INTO Billings(SN,CID,tDate,Opening,Status) VALUES (1,1,'2083÷03÷10',1500,'Opening')",
            Bill(2, "2083÷06÷01", 20, 400), Bill(3, "2083÷07÷20", 10, 200),
            "INSERT INTO BillStatement(SN,CusID,Mobile,Request,Date) VALUES (1,1,'9841000001','BILL','" & Today & "'),(2,2,'9841000002','BILL','" & Today & "')")
        ' Amount_Payable 2144 in the reply below is 1500 + 440 + 204, so the opening is summed at
        ' its amount, without its 150 fine.
        Using form As Services = Open()
            Tick(form)
            Tick(form)
        End Using
        ' Opening: 160 days, past every tier, so the last rate (10) stays; bills: 75 days at 10, 25 days at 2.
        Assert.Equal(String.Join(vbCrLf, "Customer_Name: RAM SHARMA", "Meter_Number: M-11", "Area_Number: 3.12.45",
                                 "Advance_Available: 0.00", "Amount_Payable: 2144.00",
                                 "0~2083÷03÷10~0~1500.00~150.00~1650.00", "2~2083÷06÷01~20~400.00~40.00~440.00", "3~2083÷07÷20~10~200.00~4.00~204.00"),
                     Value("SELECT Message_Reply FROM BillStatement WHERE SN=1"))
        Assert.Equal("...", Value("SELECT Message_Reply FROM BillStatement WHERE SN=2"))
    End Sub

    <Fact>
    Public Sub FineFD_AdvanceCoversAllPartOrNoneOfABill()
        Customer("(0,30,2),(30,60,5),(60,120,10)")
        ' Bill 2 is fined 10% in Tick_AnswersInquiries, yet here the 400 the advance covers gets
        ' -2%, the LF row's Adis, not the tier rate.
        Run("INSERT INTO Advance(Cuid,Credit) VALUES (1,500)", Bill(2, "2083÷06÷01", 20, 400), Bill(3, "2083÷07÷20", 10, 300), Bill(4, "2083÷08÷01", 5, 100),
            "INSERT INTO Billings(SN,CID,tDate,Opening,Status) VALUES (9,2,'2083÷03÷10',700,'Opening')")
        ' Customer 2's payable total does not carry over into customer 1's.
        GetSolmeLinBill(2)
        ' 400 all in advance: -2% of 400; 300 with 100 left: -2% of 100 and 2% of 200; 100 with none: 2%.
        Assert.Equal({"2~2083÷06÷01~20~400.00~-8.00~392.00", "3~2083÷07÷20~10~300.00~2.00~302.00", "4~2083÷08÷01~5~100.00~2.00~102.00"}, Lines())
        ' Advance still reads the full 500 after the bills have been matched against it.
        Assert.Equal(500, Advance)
        ' 796 is 392 + 302 + 102, the totals of customer 1's lines alone.
        Assert.Equal(796, DblPayable)
    End Sub

    <Fact>
    Public Sub FineFD_NegativeTierDiscountsAboveTheMinimum()
        Customer("(0,30,-3),(30,60,5)", doa:=1, minimum:=200)
        Run(Bill(2, "2083÷08÷01", 5, 1000))
        ' -24 is -3% of 800, which is the 1000 less the customer's Minimum of 200.
        Assert.Equal({"2~2083÷08÷01~5~1000.00~-24.00~976.00"}, Lines())
    End Sub

    <Fact>
    Public Sub FineEltedor_SameMonthTakesTheFirstTier_OthersCountFromTheMonthEnd()
        Customer("(0,30,2),(30,60,5),(60,120,10)")
        ' Here the Eltedor sender comes from customer 21's Send_By through Tick, whereas the later
        ' tests set SMSSender directly.
        Run("INSERT INTO Billings(SN,CID,tDate,Opening,Status) VALUES (1,1,'2083÷05÷20',500,'Opening')",
            Bill(2, "2083÷06÷10", 10, 600), Bill(3, "2083÷08÷02", 10, 1000),
            "INSERT INTO NetSMS(Customer_ID,SendSMS) VALUES (21,1)",
            "INSERT INTO Parewa_sms.DATABASE_SETTING(Customer_ID,Database_Name,Send_By) VALUES (21,'SolmeLin_Site','Eltedor Khanepani')",
            "INSERT INTO BillStatement(SN,CusID,Date) VALUES (1,1,'" & Today & "')")
        Using form As Services = Open()
            ' Amount_Payable 2150 is 500 + 630 + 1020, so, as in Tick_AnswersInquiries, the
            ' opening counts without its 50 fine.
            Tick(form)
        End Using
        ' From the month ends: 2083÷05/31 is 76 days to 2083÷08÷15: 10%; 2083÷06/31, 45 days: 5%; the stop date's month: the first tier, 2%.
        Assert.EndsWith(String.Join(vbCrLf, "Amount_Payable: 2150.00", "0~2083÷05÷20~0~500.00~50.00~550.00", "2~2083÷06÷10~10~600.00~30.00~630.00", "3~2083÷08÷02~10~1000.00~20.00~1020.00"),
                        Value("SELECT Message_Reply FROM BillStatement WHERE SN=1"))
    End Sub

    <Theory>
    <InlineData(1, 1, "-10.00~590.00", "-18.00~982.00")>
    <InlineData(2, 1, "-8.00~592.00", "-16.00~984.00")>
    <InlineData(3, 1, "-6.00~594.00", "-14.00~986.00")>
    <InlineData(4, 1, "-4.00~596.00", "-12.00~988.00")>
    <InlineData(2, 0, "-12.00~588.00", "-20.00~980.00")>
    Public Sub FineEltedor_AdvanceDiscountsAboveTheTariffMinimum(customerType As Integer, doa As Integer, fine2 As String, fine3 As String)
        ' Customer types 1 to 4 pick Rs, Prs, BRs or GRs (100 to 400) from tariff 4's
        ' MinimumSetting row, and only the part above that minimum earns the 2% discount. For
        ' example, type 2 gives -2% of 600-200 = -8. With DOA 0 no minimum is taken, so the same
        ' bill gives -2% of 600 = -12.
        Customer("(0,30,2),(30,60,5)", doa:=doa, customerType:=customerType)
        Run("INSERT INTO Advance(Cuid,Credit) VALUES (1,5000)", Bill(2, "2083÷06÷10", 10, 600), Bill(3, "2083÷08÷02", 10, 1000))
        SMSSender = "Eltedor Khanepani"
        Assert.Equal({"2~2083÷06÷10~10~600.00~" & fine2, "3~2083÷08÷02~10~1000.00~" & fine3}, Lines())
    End Sub

    <Fact>
    Public Sub FineEltedor_AdvanceCoversPartOfABill_DiscountsThatPartAndFinesTheRest()
        Customer("(0,30,2),(30,60,5)")
        ' Customer's default DOA of 0 takes no minimum, so bill 2 gets -2% of the whole 600 and
        ' uses 600 of the 1000 advance.
        Run("INSERT INTO Advance(Cuid,Credit) VALUES (1,1000)", Bill(2, "2083÷06÷10", 10, 600), Bill(3, "2083÷08÷02", 10, 1000))
        SMSSender = "Eltedor Khanepani"
        ' 400 of the advance is left for the 1000 bill: -2% of 400 and 2% of 600.
        Assert.Equal({"2~2083÷06÷10~10~600.00~-12.00~588.00", "3~2083÷08÷02~10~1000.00~4.00~1004.00"}, Lines())
    End Sub

    <Fact>
    Public Sub FineEltedor_EmptyDOAReadsAsNoMinimum()
        Customer("(0,30,2)")
        ' With DOA NULL the 1000 bill still gets the plain 2% tier fine of 20.
        Run("UPDATE tblfinerate SET DOA=NULL WHERE Status='LF'", Bill(2, "2083÷08÷01", 5, 1000))
        SMSSender = "Eltedor Khanepani"
        Assert.Equal({"2~2083÷08÷01~5~1000.00~20.00~1020.00"}, Lines())
    End Sub

    <Fact>
    Public Sub StopDate_OnlyWhenStopPIsSet()
        Customer("(0,30,2),(30,9999,10)")
        ' The bill is 9 days old at StopFrom 2083÷06÷10, which puts it in the 2% tier.
        Run("UPDATE tblfinerate SET StopFrom='2083÷06÷10' WHERE Status='LF'", Bill(2, "2083÷06÷01", 10, 100))
        Assert.Equal({"2~2083÷06÷01~10~100.00~2.00~102.00"}, Lines())
        ' With StopP 0 the same bill moves to the 10% tier, so its age is no longer counted to
        ' StopFrom.
        Run("UPDATE tblfinerate SET StopP=0 WHERE Status='LF'")
        Assert.Equal({"2~2083÷06÷01~10~100.00~10.00~110.00"}, Lines())
    End Sub

    <Fact>
    Public Sub MoreThan12Bills_AskToContactTheOffice()
        Customer("(0,30,2)")
        ' n Mod 12 + 1 gives months 02 to 12, then 01 and 02 again, so two bills share 2082÷02÷01.
        ' The reply turns on the 13 bills even though only 12 months appear.
        Run(Enumerable.Range(1, 13).Select(Function(n) Bill(n, "2082÷" & Format(n Mod 12 + 1, "00") & "÷01", 1, 10)).ToArray())
        Assert.Equal("More than 12 month transaction found. Please contact to office.", GetSolmeLinBill(1))
    End Sub
End Class
