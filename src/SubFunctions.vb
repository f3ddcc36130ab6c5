''' <summary>
''' The public fields hold state that several routines share. GetSolmeLinBill reads and writes
''' RTotal1, RadvDue, Advance and DblPayable, and its fine choice depends on SMSSender.
''' </summary>
Module SubFunctions
    Public StrDatabaseType As String
    Public StrSoftType As String
    Public StrSender, StrServer, StrDatabase, StrUser, StrPassword As String
    Public ExamNo As Integer
    Public StrDatabaseFile As String
    Public CriticalMsg As String = ""
    Public RadvDue, RTotal1, DblPayable, Advance As Double
    Public OnlineSMS As Boolean
    Public CustomerID As Long
    ''' <summary>
    ''' Matched as a substring: any sender value containing "Eltedor" sends GetSolmeLinBill to
    ''' FineEltedor, and every other value, including an empty one, sends it to FineFD.
    ''' </summary>
    Public SMSSender As String
    ''' <summary>
    ''' Runs sp_getbalance for the id and takes BalDue from the last row returned, rounded to two
    ''' decimals by Format and converted back to Double. No rows leave the result at 0, and any
    ''' exception, such as a failed query, also returns 0.
    ''' </summary>
    Public Function GetCurrentBalance(LngID As Long) As Double
        Try
            Dim dao1 As New NextDAO
            Dim DTable As DataTable
            Dim SN As Long = 0
            Dim CurrNum, AdvPcnt, DblPcnt, Adv, TotAdv As Double
            Dim TAdv As Double = 0
            Dim StrSql As String
            Dim AdvOK, DOA As Boolean
            Dim TotalPaidAmt, TotalPayableAmt, Balance As Double
            Dim crrnt, Billings, Previous As String
            Balance = 0
            StrSql = "Exec sp_getbalance " & CStr(LngID)
            DTable = dao1.ExecuteDataTable(StrSql)
            For Each DR As DataRow In DTable.Rows
                Balance = Format(Val(DR("BalDue")), "0.00")
            Next

            GetCurrentBalance = Balance
        Catch ex As Exception
            GetCurrentBalance = 0
        End Try
    End Function
    ''' <summary>
    ''' Returns Send_By from the customer's DATABASE_SETTING row and also overwrites the shared
    ''' StrDatabase with that row's Database_Name. With several rows the last one wins. With no rows
    ''' the sender is empty and StrDatabase keeps its earlier value. There is no Try here, so query
    ''' errors reach the caller.
    ''' </summary>
    Public Function GetSMSSender(CusID As Long) As String
        Dim StrSql As String
        Dim RtnSender As String = ""
        StrSql = "Select * from DATABASE_SETTING Where Customer_ID=" & CusID
        Dim DAO1 As New NextDAO
        Dim Dtable As DataTable = DAO1.ExecuteDataTable(StrSql)
        For Each MR As DataRow In Dtable.Rows
            RtnSender = MR!Send_By.ToString
            StrDatabase = MR!Database_Name.ToString

        Next
        Return RtnSender
    End Function
    ''' <summary>
    ''' Builds three CRLF-separated lines from the last matching CustomerInfo row. Area_Number joins
    ''' AID, RDate and HouseNo with dots, so AID 3, RDate 12 and HouseNo 45 give 3.12.45. No row, or
    ''' any error, returns an empty string.
    ''' </summary>
    Public Function GetCustomerDetails(LngCID As Long) As String
        Try
            Dim StrDetails As String = ""
            Dim Dao1 As New Dao
            Dim StrSql As String = "Select DName,MtrNo,AID,RDate,HouseNo from CustomerInfo Where sn=" & CStr(LngCID)
            Dim DTables As DataTable = Dao1.ExecuteDataTable(StrSql)
            For Each R1 As DataRow In DTables.Rows
                StrDetails = "Customer_Name: " & UCase(R1!DName) & vbCrLf & "Meter_Number: " & R1!MtrNo & vbCrLf & "Area_Number: " & R1!AID & "." & R1!RDate & "." & R1!HouseNo

            Next
            Return StrDetails
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns one line per outstanding charge, each with six "~"-separated fields: billing SN,
    ''' date, units, amount, fine and amount plus fine. An opening-balance line, if any, comes
    ''' first, then unlocked bills from oldest to newest. While it runs it leaves the advance, the
    ''' advance still uncovered, the running balance and the payable total in the shared fields.
    ''' </summary>
    Public Function GetSolmeLinBill(LngCID As Long) As String

        Try
            Dim TotBill, TotFine, RTotal, CurrBal, AAdv As Double
            Dim TAmt As Double = 0
            Dim MMs As Integer
            Dim OCN As Integer = 0
            Dim AdvDue, HasBill As Boolean
            Dim stDate, RadDate As String
            RadDate = "0000÷00÷00"
            ' RTotal1 is the running sum of balances that FineEltedor compares with the advance.
            ' It and the payable total must be zeroed per customer, or totals from an earlier call carry over.
            RTotal1 = 0
            DblPayable = 0
            Dim Dao1 As New Dao
            ' Advance is reset before its query, so a customer with no advance rows keeps 0.
            Advance = 0
            Dim cstatus As String
            Dim Str1s As String = "Select * from tblfinerate Where Status='LF'"
            Dim DTable As DataTable = Dao1.ExecuteDataTable(Str1s)
            ' Of the LF rows with StopP = 1, the last one whose StopFrom is not the placeholder
            ' supplies RadDate. The fine routines then measure lateness up to that date instead of
            ' today.
            For Each DR As DataRow In DTable.Rows
                If DR!StopP = 1 Then
                    If DR!StopFrom <> "0000÷00÷00" Then RadDate = DR!StopFrom.ToString

                End If
            Next
            ' A customer with no Advance rows gets a NULL sum. Its ToString is empty and Val of
            ' that is 0, so Advance stays 0.
            Dim StrAdv As String = "SELECT (Sum(Credit)-Sum(Debit)) as Adv FROM Advance Where cuid=" & CStr(LngCID)
            Dim DTable2 As DataTable = Dao1.ExecuteDataTable(StrAdv)
            For Each AdR As DataRow In DTable2.Rows
                Advance = Format(Val(AdR!adv.ToString), "0.00")

            Next
            ' The HAVING clause yields a row only while opening minus paid is positive, so a
            ' settled opening balance produces no opening line. sno is the smallest billing SN of
            ' the group.
            Dim StrSql As String = "Select CustomerInfo.SN,CustomerInfo.OpFrom,CustomerInfo.TID,CustomerInfo.Ctype,min(Billings.SN) as sno,Min(Billings.Tdate) as tdate,Max(Billings.Tdate) as Mdate, Min(Billings.Month) as MM, Sum(Billings.Opening) as Op,Sum(Billings.Opaid) as Pp,(Sum(Billings.Opening)-Sum(Billings.Opaid)) as Total from CustomerInfo Inner Join Billings on CustomerInfo.SN=Billings.CID Where CustomerInfo.SN=" & CStr(LngCID) & " Group By CustomerInfo.SN,CustomerInfo.OpFrom,CustomerInfo.TID,CustomerInfo.Ctype Having (Sum(Billings.Opening)-Sum(Billings.Opaid))>0"
            Dim DTable1 As DataTable = Dao1.ExecuteDataTable(StrSql)
            Dim [CType] As String = ""
            Dim TID As Long = 0
            Dim TDate, OpBillings As String
            Dim StartDate, AdvDate As String
            Dim SNo As Long

            TDate = ""
            CurrBal = 0
            OpBillings = ""

            ' RadvDue must be set before any FineFD call, because FineFD draws it down bill by
            ' bill as each one is covered by the advance.
            RadvDue = Advance
            For Each MR As DataRow In DTable1.Rows
                [CType] = MR!Ctype.ToString
                TID = MR!TID.ToString
                SNo = MR!SNo.ToString
                TDate = MR!tDate
                CurrBal = MR!Total

            Next
            Dim OpFine As Double = 0
            ' SNo is still 0 when the opening query found no row, which skips the opening line
            ' entirely.
            If SNo > 0 Then
                If InStr(SMSSender, "Eltedor") > 0 Then
                    OpFine = FineEltedor(LngCID, Advance, True, SNo, RadDate)
                Else
                    OpFine = FineFD(LngCID, Advance, True, SNo, RadDate)

                End If
                ' The opening line uses 0 as its SN and 0 as its units. For example, a balance of
                ' 300 with a fine of -6 gives fields 300.00, -6.00 and 294.00 after the date.
                OpBillings = "0" & "~" & TDate & "~0~" & Format(CurrBal, "0.00") & "~" & Format(OpFine, "0.00") & "~" & Format(CurrBal + OpFine, "0.00")
                HasBill = True
                ' DblPayable is seeded with the opening balance alone. Each bill below then adds
                ' its amount plus its fine.
                DblPayable = CurrBal

            End If

            Dim LTotBill As Double = 0
            Dim find1, BillFine, SumFine As Double
            TotBill = 0
            find1 = 0
            BillFine = 0
            Dim Str3s As String
            ' Ascending date order matters: RTotal1 and RadvDue accumulate across the fine calls,
            ' so earlier bills use up the advance first.
            Str3s = "select CustomerInfo.Ctype,CustomerInfo.TID,Billings.* from CustomerInfo Inner Join Billings on CustomerInfo.SN=Billings.CID where Billings.Lock=0 and Billings.CID= " & CStr(LngCID) & " and Billings.Status in('Billing') order by Billings.tdate Asc"
            Dim DTable3 As DataTable = Dao1.ExecuteDataTable(Str3s)
            For Each DR2 As DataRow In DTable3.Rows
                MMs = MMs + 1
                TDate = DR2!tDate

                TotBill = TotBill + DR2!Total
                If InStr(SMSSender, "Eltedor") > 0 Then
                    BillFine = FineEltedor(LngCID, Advance, False, DR2!SN.ToString, RadDate)
                Else
                    BillFine = FineFD(LngCID, Advance, False, DR2!SN.ToString, RadDate)

                End If
                SumFine += BillFine
                OCN = DR2!SN.ToString
                If HasBill = False Then
                    ' The units field is CurrNum minus PreNum. If no opening line exists, the
                    ' first bill starts the text, and later bills are appended after a CRLF.
                    OpBillings = CStr(OCN) & "~" & TDate & "~" & DR2!CurrNum - DR2!PreNum & "~" & Format(Val(DR2!Total), "0.00") & "~" & Format(BillFine, "0.00") & "~" & Format(Val(DR2!Total) + BillFine, "0.00")
                    HasBill = True
                Else
                    OpBillings = OpBillings & vbCrLf & CStr(OCN) & "~" & TDate & "~" & DR2!CurrNum - DR2!PreNum & "~" & Format(Val(DR2!Total), "0.00") & "~" & Format(BillFine, "0.00") & "~" & Format(Val(DR2!Total) + BillFine, "0.00")
                End If
                DblPayable = DblPayable + Val(DR2!Total) + BillFine
            Next
            ' MMs counts the bill rows only. More than 12 replaces the lines with a message, but
            ' the shared totals have already been updated by then.
            If MMs > 12 Then
                GetSolmeLinBill = "More than 12 month transaction found. Please contact to office."
                Exit Function
            End If
            GetSolmeLinBill = OpBillings
        Catch ex As Exception
            ' On error the result is empty, while the shared totals may hold values from a partial
            ' run.
            GetSolmeLinBill = ""

        End Try
    End Function
    '============================================End Of Function====================================================================================
    Public Function FineEltedor(LngID As Long, DblAdv As Double, IsOpening As Boolean, LngSN As Long, StrDate As String) As Double
        ' Works out the fine for a single opening group (IsOpening) or a single bill (LngSN) as a
        ' signed amount. A negative result is a discount for advance payment. The rate depends on
        ' the months and days between the bill's month end and the reference date, and on how much
        ' of DblAdv is left after the bills already added to RTotal1.
        Try
            Dim stDate, AdvDate, RadDate As String
            Dim DOA As Boolean

            Dim Dao1 As New Dao
            Dim StrSql As String

            If IsOpening = True Then
                StrSql = "Select CustomerInfo.SN,CustomerInfo.OpFrom,CustomerInfo.TID,CustomerInfo.Ctype,Max(Billings.SN) as sno,Min(Billings.Tdate) as tdate,Max(Billings.Tdate) as Mdate, Min(Billings.Month) as MM, Sum(Billings.Opening) as Op,Sum(Billings.Opaid) as Pp,(Sum(Billings.Opening)-Sum(Billings.Opaid)) as Total from CustomerInfo Inner Join Billings on CustomerInfo.SN=Billings.CID Where CustomerInfo.SN=" & CStr(LngID) & " and Billings.SN=" & CStr(LngSN) & " Group By CustomerInfo.SN,CustomerInfo.OpFrom,CustomerInfo.TID,CustomerInfo.Ctype Having (Sum(Billings.Opening)-Sum(Billings.Opaid))>0"
            Else
                StrSql = "select CustomerInfo.Ctype,CustomerInfo.TID,Billings.* from CustomerInfo Inner Join Billings on CustomerInfo.SN=Billings.CID where Billings.Lock=0 and Billings.CID= " & CStr(LngID) & " and Billings.Status in('Billing') and Billings.SN=" & CStr(LngSN) & " order by Billings.tdate Asc"

            End If

            Dim bs As New BSUtility
            Dim RBill As String
            ' The placeholder means no stop date was configured, so lateness is measured up to
            ' today's BS date.
            If StrDate = "0000÷00÷00" Then
                RBill = bs.GetADToBS(Now)
            Else
                RBill = StrDate
            End If

            Dim DTables As DataTable = Dao1.ExecuteDataTable(StrSql)
            Dim LastBillDate, BillDate As String
            Dim DatDiff As Double
            Dim Dayss As Integer
            Dim FinRate As Double
            Dim CurrBal As Double
            Dim PEnd As Integer
            Dim TID, [CTYPE] As Integer

            LastBillDate = "0000/00/00"

            CurrBal = 0
            For Each DR As DataRow In DTables.Rows

                ' For an opening group the later of tdate and OpFrom is used, compared as strings,
                ' and an empty OpFrom falls back to tdate. With no row the date stays all zeros
                ' and CurrBal stays 0.
                If IsOpening = True Then
                    If DR!tDate > DR!OpFrom.ToString Then
                        LastBillDate = DR!tdate.ToString
                    ElseIf DR!OpFrom.ToString = "" Then
                        LastBillDate = DR!tDate.ToString
                    Else
                        LastBillDate = DR!OpFrom.ToString
                    End If
                Else
                    LastBillDate = DR!tdate.ToString

                End If

                CurrBal = DR!Total
            Next
            ' Keeps the year and month of the last bill and takes the day part from what
            ' BSYear(year).Month(month) returns. Months and days are then counted from that point
            ' rather than from the bill day.
            RadDate = Mid(LastBillDate, 1, 7) & "/" & CInt(bs.BSYear(Val(Left(LastBillDate, 4))).Month(Val(Mid(LastBillDate, 6, 2))))
            stDate = RBill
            DatDiff = bs.GetDateDiffInMonthForBS(stDate, RadDate)
            ' This and the later comparisons rely on fixed-width year/month/day strings, so string
            ' order matches date order. A last bill after the reference date means no days have
            ' passed.
            If LastBillDate > RBill Then
                Dayss = 0
            Else
                Dayss = bs.DateDiffInDaysForBS(RadDate, RBill)

            End If
            Dim FinePer As Double
            Dim Daysfrom, Daysto As Integer

            StrSql = "Select * from tblfinerate where status='GF' order by fpcnt asc"
            Dim DTable6 As DataTable = Dao1.ExecuteDataTable(StrSql)
            Daysfrom = 0
            Daysto = 0
            FinRate = 0
            ' GF rows run from the lowest fpcnt up, and the first row that matches decides the
            ' rate. A bill in the future gets 0. A month difference of 0 takes the lowest rate.
            ' Otherwise the first row whose Daysto exceeds the days passed is used. If nothing
            ' matches, FinePer keeps the last row's rate.
            For Each DR5 As DataRow In DTable6.Rows
                Daysfrom = DR5!Daysfrom.ToString
                Daysto = DR5!Daysto.ToString
                FinRate = DR5!fPcnt.ToString
                FinePer = FinRate
                If LastBillDate > RBill Then
                    FinePer = 0
                    Exit For
                ElseIf DatDiff = 0 Then
                    FinePer = FinRate
                    Exit For
                ElseIf DatDiff > 0 And Dayss < Daysto Then
                    PEnd = Dayss
                    FinePer = FinRate
                    Exit For
                End If
            Next
            ' Adding CurrBal here makes RTotal1 the total of this bill and every earlier bill in
            ' the same GetSolmeLinBill run.
            RTotal1 += CurrBal

            Dim AdvPer, AdisAmt As Double
            AdvPer = 0
            StrSql = "Select Adis,DOA from tblFineRate Where Status='LF'"
            Dim DT12 As DataTable = Dao1.ExecuteDataTable(StrSql)
            ' Adis from the last LF row is the advance discount percent. A NULL DOA counts as
            ' False, which later cancels the minimum deduction.
            For Each RW2 As DataRow In DT12.Rows
                DOA = If(IsDBNull(RW2!DOA), False, RW2!DOA)
                AdvPer = RW2!Adis.ToString

            Next
            AdisAmt = 0
            [CTYPE] = 0
            TID = 0

            StrSql = "Select TID,Ctype,Minimum from CustomerInfo Where sn=" & CStr(LngID)
            Dim DT3 As DataTable = Dao1.ExecuteDataTable(StrSql)
            For Each DRR As DataRow In DT3.Rows
                AdisAmt = DRR!Minimum
                [CTYPE] = DRR!Ctype
                TID = DRR!TID

            Next
            ' A customer Minimum of 0 falls back to the MinimumSetting row for the tariff. Ctype
            ' 2, 3 and 4 pick PRs, BRs and GRs, and any other value picks Rs.
            If AdisAmt = 0 Then

                StrSql = "Select Unit,Rs,Punit,Prs,BUnit,BRs,GUnit,GRs from MinimumSetting Where TID=" & CStr(TID)
                Dim DT4 As DataTable = Dao1.ExecuteDataTable(StrSql)
                For Each DR3 As DataRow In DT4.Rows
                    If [CTYPE] = 2 Then
                        AdisAmt = DR3!PRs.ToString
                    ElseIf [CTYPE] = 3 Then
                        AdisAmt = DR3!BRs.ToString
                    ElseIf [CTYPE] = 4 Then
                        AdisAmt = DR3!GRs.ToString
                    Else
                        AdisAmt = DR3!Rs.ToString
                    End If
                Next
            End If
            If DOA = False Then AdisAmt = 0
            Dim stAdv As Integer
            Dim RAdv, LRAdv As Integer
            Dim RFine As Double

            stAdv = 0
            LRAdv = 0
            RAdv = 0
            ' If the advance covers every balance so far, the whole bill gets the discount. For
            ' example, advance 1000, RTotal1 600, CurrBal 600, AdisAmt 100 and Adis 2 give (500 ×
            ' -2) / 100 = -10.
            If Val(DblAdv) >= RTotal1 Then
                FinePer = -AdvPer
                RAdv = Val(DblAdv) - RTotal1
            Else
                If Val(DblAdv) = 0 Then
                    stAdv = 0
                Else
                    ' This is the part of the advance left for this bill after the earlier bills.
                    ' For example, advance 500 with earlier bills of 300 and this bill of 400
                    ' leaves 200. The value is rounded to a whole number because stAdv is Integer.
                    stAdv = Val(DblAdv) - (RTotal1 - CurrBal)
                    RAdv = 0
                End If
            End If
            FinRate = FinePer
            If FinRate < 0 Then
                RFine = ((CurrBal - AdisAmt) * FinePer) / 100
            Else
                ' Continuing the example: the covered 200 earns -4 at Adis 2. The uncovered |500 -
                ' 700| = 200 is fined at the rate, 10 at 5%, for a net fine of 6. Once the advance
                ' is used up, stAdv is not positive and the plain rate applies to the whole
                ' balance.
                If stAdv > 0 And LRAdv = 0 Then
                    RFine = (stAdv * -AdvPer) / 100
                    RAdv = Math.Abs(Val(DblAdv) - RTotal1)
                    RFine += (RAdv * FinRate) / 100
                Else
                    RFine = (CurrBal * FinePer) / 100
                End If
                stAdv = 0
                RAdv = 0
            End If
            Return RFine

        Catch ex As Exception
            Return 0

        End Try

    End Function
    '=============================================================End Of Function================================================================
    Public Function FineFD(LngID As Long, DblAdv As Double, IsOpening As Boolean, LngSN As Long, StrDate As String) As Double
        ' Same inputs and result as FineEltedor, but days count from the bill date itself. Advance
        ' cover comes from the shared RadvDue, which each call reduces, instead of from comparing
        ' DblAdv with RTotal1.
        Try
            Dim stDate, AdvDate As String
            Dim DOA As Boolean

            Dim Dao1 As New Dao
            Dim StrSql As String

            If IsOpening = True Then
                StrSql = "Select CustomerInfo.SN,CustomerInfo.OpFrom,CustomerInfo.TID,CustomerInfo.Ctype,Max(Billings.SN) as sno,Min(Billings.Tdate) as tdate,Max(Billings.Tdate) as Mdate, Min(Billings.Month) as MM, Sum(Billings.Opening) as Op,Sum(Billings.Opaid) as Pp,(Sum(Billings.Opening)-Sum(Billings.Opaid)) as Total from CustomerInfo Inner Join Billings on CustomerInfo.SN=Billings.CID Where CustomerInfo.SN=" & CStr(LngID) & " and Billings.SN=" & CStr(LngSN) & " Group By CustomerInfo.SN,CustomerInfo.OpFrom,CustomerInfo.TID,CustomerInfo.Ctype Having (Sum(Billings.Opening)-Sum(Billings.Opaid))>0"
            Else
                StrSql = "select CustomerInfo.Ctype,CustomerInfo.TID,Billings.* from CustomerInfo Inner Join Billings on CustomerInfo.SN=Billings.CID where Billings.Lock=0 and Billings.CID= " & CStr(LngID) & " and Billings.Status in('Billing') and Billings.SN=" & CStr(LngSN) & " order by Billings.tdate Asc"

            End If

            Dim bs As New BSUtility
            Dim RBill As String
            If StrDate = "0000÷00÷00" Then
                RBill = bs.GetADToBS(Now)
            Else
                RBill = StrDate
            End If

            Dim DTables As DataTable = Dao1.ExecuteDataTable(StrSql)
            Dim LastBillDate, BillDate As String
            Dim DatDiff As Double
            Dim Dayss As Integer
            Dim FinRate As Double
            Dim CurrBal As Double
            Dim PEnd As Integer
            Dim TID, [CTYPE] As Integer

            LastBillDate = "0000/00/00"

            CurrBal = 0
            For Each DR As DataRow In DTables.Rows

                ' Unlike FineEltedor, an empty OpFrom is not treated specially here. The "÷"
                ' separators are converted to "/" so the string comparison with RBill, also
                ' converted below, compares like with like.
                If IsOpening = True Then
                    If DR!tDate > DR!OpFrom.ToString Then
                        LastBillDate = Replace(DR!tdate.ToString, "÷", "/")
                    Else
                        LastBillDate = Replace(DR!OpFrom.ToString, "÷", "/")
                    End If
                Else
                    LastBillDate = Replace(DR!tdate.ToString, "÷", "/")

                End If

                CurrBal = DR!Total
            Next
            RBill = Replace(RBill, "÷", "/")
            If LastBillDate > RBill Then
                Dayss = 0
            Else
                ' Unlike FineEltedor, the days here count from the bill date itself.
                Dayss = bs.DateDiffInDaysForBS(LastBillDate, RBill)

            End If
            Dim FinePer As Double
            Dim Daysfrom, Daysto As Integer

            StrSql = "Select * from tblfinerate where status='GF' order by fpcnt asc"
            Dim DTable6 As DataTable = Dao1.ExecuteDataTable(StrSql)
            Daysfrom = 0
            Daysto = 0
            FinRate = 0
            ' The first GF row, in ascending fpcnt order, whose Daysto exceeds the days passed
            ' decides the rate. If none qualifies, the last row's rate stays in force.
            For Each DR5 As DataRow In DTable6.Rows
                Daysfrom = DR5!Daysfrom.ToString
                Daysto = DR5!Daysto.ToString
                FinRate = DR5!fPcnt.ToString
                FinePer = FinRate
                If Dayss < Daysto Then
                    PEnd = Dayss
                    FinePer = FinRate
                    Exit For
                End If
            Next
            RTotal1 += CurrBal

            Dim AdvPer, AdisAmt As Double
            AdvPer = 0
            ' The SQL isnull turns a missing DOA into 0. Its text converts to False, which zeroes
            ' the minimum deduction.
            StrSql = "Select Adis,isnull(DOA,0) as DOA from tblFineRate Where Status='LF'"
            Dim DT12 As DataTable = Dao1.ExecuteDataTable(StrSql)
            For Each RW2 As DataRow In DT12.Rows
                DOA = RW2!DOA.ToString
                AdvPer = RW2!Adis.ToString

            Next
            AdisAmt = 0
            [CTYPE] = 0
            TID = 0

            StrSql = "Select TID,Ctype,Minimum from CustomerInfo Where sn=" & CStr(LngID)
            Dim DT3 As DataTable = Dao1.ExecuteDataTable(StrSql)
            For Each DRR As DataRow In DT3.Rows
                AdisAmt = DRR!Minimum
                [CTYPE] = DRR!Ctype
                TID = DRR!TID

            Next
            If AdisAmt = 0 Then

                StrSql = "Select Unit,Rs,Punit,Prs,BUnit,BRs,GUnit,GRs from MinimumSetting Where TID=" & CStr(TID)
                Dim DT4 As DataTable = Dao1.ExecuteDataTable(StrSql)
                For Each DR3 As DataRow In DT4.Rows
                    If [CTYPE] = 2 Then
                        AdisAmt = DR3!PRs.ToString
                    ElseIf [CTYPE] = 3 Then
                        AdisAmt = DR3!BRs.ToString
                    ElseIf [CTYPE] = 4 Then
                        AdisAmt = DR3!GRs.ToString
                    Else
                        AdisAmt = DR3!Rs.ToString
                    End If
                Next
            End If
            If DOA = False Then AdisAmt = 0

            Dim RBAmt, RFine, RTotal, CurrBal1 As Double
            Dim RAd, RCAd As Double
            Dim RAdv, LRAdv, RCAdv As Double
            RAdv = 0
            LRAdv = 0
            RCAdv = 0
            RAd = 0
            RCAd = 0
            ' When some advance remains, it covers this bill first. For example, RadvDue 200,
            ' CurrBal 400, Adis 2 and rate 5: 200 is covered at -2%, giving -4, and the other 200
            ' is fined at 5%, giving 10, for a result of 6, and RadvDue drops to 0.
            If RadvDue > 0 Then
                If CurrBal > RadvDue Then
                    RCAd = RadvDue
                    RAd = CurrBal - RadvDue
                    RadvDue = 0
                    RFine = (((-AdvPer * RCAd) / 100) + ((FinRate * RAd) / 100))
                Else
                    ' When the remaining advance covers the whole bill, only the discount applies.
                    ' For example, CurrBal 300 at Adis 2 gives -6, and RadvDue keeps whatever is
                    ' left over for the next bill.
                    RCAd = CurrBal
                    RAd = 0
                    RadvDue -= CurrBal
                    RFine = (((-AdvPer * RCAd) / 100) + ((FinRate * RAd) / 100))
                End If
            Else
                RCAd = 0
                ' With no advance left, a negative rate is applied to the balance minus the
                ' minimum amount, while a positive rate is applied to the full balance.
                If FinRate < 0 Then
                    RAd = CurrBal - AdisAmt
                Else
                    RAd = CurrBal

                End If


                RFine = (((-AdvPer * RCAd) / 100) + ((FinRate * RAd) / 100))
            End If
            Return RFine
        Catch ex As Exception
            Return 0

        End Try

    End Function

End Module
