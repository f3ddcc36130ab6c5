''' <summary>
''' Tests BSUtility directly and through the form's Tick. The Tick test seeds two bills dated with
''' the placeholder 0000÷00÷00, each with an AD eDate, and ticks twice. It then expects each bill's
''' tDate, and the Date of the Advance row with the same customer and receipt number, to hold the BS
''' form of that eDate, while an Advance row matching no bill keeps its empty date. The other tests
''' cover conversions at month and year ends, month lengths and the position-based differences.
''' </summary>
Public Class BSUtilityTests
    <Fact>
    Public Sub Tick_ConvertsOneBillDateAndItsAdvance()
        Clear()
        Run("INSERT INTO Billings(SN,CID,RNo,tDate,eDate,Status) VALUES (1,5,11,'0000÷00÷00','2024-07-15','Billing'),(2,6,12,'0000÷00÷00','2025-04-14 10:30:00','Billing')",
            "INSERT INTO Advance(Cuid,Rno,Date,Credit) VALUES (5,11,'',100),(6,12,'',100),(6,99,'',100)")
        Using form As Services = Open()
            Tick(form)
            ' After the first Tick only one bill still has the placeholder, so each of the two
            ' Ticks converts one bill.
            Assert.Equal("1", Value("SELECT COUNT(*) FROM Billings WHERE tDate='0000÷00÷00'"))
            Tick(form)
        End Using
        Assert.Equal("2081÷03÷31", Value("SELECT tDate FROM Billings WHERE SN=1"))
        Assert.Equal("2082÷01÷01", Value("SELECT tDate FROM Billings WHERE SN=2"))
        Assert.Equal("2081÷03÷31", Value("SELECT Date FROM Advance WHERE Rno=11"))
        Assert.Equal("2082÷01÷01", Value("SELECT Date FROM Advance WHERE Rno=12"))
        Assert.Equal("", Value("SELECT Date FROM Advance WHERE Rno=99"))
    End Sub

    <Theory>
    <InlineData("1943-04-14", "2000÷01÷01")>
    <InlineData("2025-04-13", "2081÷12÷31")>
    <InlineData("2025-04-14", "2082÷01÷01")>
    <InlineData("2024-07-15", "2081÷03÷31")>
    <InlineData("2024-07-16", "2081÷04÷01")>
    <InlineData("2034-04-13", "2090÷12÷30")>
    Public Sub GetADToBS_ConvertsAtYearAndMonthEnds(ad As String, bs As String)
        ' The cases cover the first day of the table, the turn from 2081 to 2082, both sides of
        ' the 31-day month 3 of 2081, and 2090÷12÷30, the table's last day.
        Assert.Equal(bs, New BSUtility().GetADToBS(Date.Parse(ad)))
    End Sub

    <Fact>
    Public Sub BSYear_GivesTheMonthLengths()
        Dim bs As New BSUtility
        Assert.Equal(30, bs.BSYear(2000).Month(1))
        Assert.Equal(31, bs.BSYear(2081).Month(3))
        Assert.Equal(32, bs.BSYear(2081).Month(4))
        Assert.Equal(30, bs.BSYear(2082).Month(12))
    End Sub

    <Fact>
    Public Sub Differences_ReadTheDateByPosition()
        Dim bs As New BSUtility
        Assert.Equal(0, bs.GetDateDiffInMonthForBS("2083÷08÷29", "2083/08/01"))
        Assert.Equal(9, bs.GetDateDiffInMonthForBS("2083/08/15", "2082÷11/30"))
        Assert.Equal(1, bs.DateDiffInDaysForBS("2081/12/31", "2082÷01÷01"))
        Assert.Equal(-14, bs.DateDiffInDaysForBS("2083÷08÷29", "2083/08/15"))
        Assert.Equal(883, bs.DateDiffInDaysForBS("2081÷03/31", "2083÷08÷29"))
    End Sub
End Class
