' Runs a background service form over the billing database. Each timer tick answers one pending
' bill-statement request and fills in the converted date for one billing record. When online SMS
' is enabled, each tick also queues payment messages for sending. Load shows today's statements
' and calls GetOnlineSMS once, which sets the shared CustomerID and SMSSender values that the tick
' reads later. Any exception during load or a tick only changes the status label, so the next tick
' simply tries again.
Imports System.Data


Public Class Services

    Private Sub Services_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LblDate.Text = "Totday: " & Now() & " [Server connected.]"
            Me.Text = "Sercives: Sample Water Supply"
            ' The yyyy/MM/dd text fills the date box and is also the exact string LoadData
            ' compares with BillStatement.Date.
            TxtDate.Text = Format(Now(), "yyyy/MM/dd")
            LoadData(TxtDate.Text)

            ' This is read only at load, so a later change to NetSMS is not seen until the form
            ' loads again.
            OnlineSMS = GetOnlineSMS()
        Catch ex As Exception
            LblDate.Text = "Totday: " & Now() & " [Server not connected.]"
        End Try
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            LblDate.Text = "Totday: " & Now() & " [Server connected.]"
            ' These are zeroed on every tick so amounts left from an earlier reply are not carried
            ' into this one.
            Advance = 0
            DblPayable = 0
            Dim objDao As Dao = New Dao
            ' Only one unanswered request is handled per tick. Any reply written, even the
            ' placeholder, takes the row out of this null filter, so the next tick moves on.
            Dim strQuery As String = "Select top 1 * from BillStatement Where Message_Reply is null"
            Dim dtb As DataTable = objDao.ExecuteDataTable(strQuery)
            Dim strUpdate As String = ""
            For Each r As DataRow In dtb.Rows

                Dim CusID As Long = r("CusID").ToString
                Dim SN As Long = r("SN")
                Dim strRply As String = GetSolmeLinBill(CusID)
                Dim PrefixDesc As String = ""
                If strRply <> "" Then
                    ' When the advance exceeds what is owed, the difference is shown as credit:
                    ' Advance 500 and DblPayable 200 give 300.00 (Adv), while Advance 200 and
                    ' DblPayable 500 give 300.00.
                    If Advance > DblPayable Then
                        PrefixDesc = GetCustomerDetails(r("CusID")) & vbCrLf & "Advance_Available: " & Format(Advance, "0.00") & vbCrLf & "Amount_Payable: " & Format(Advance - DblPayable, "0.00") & " (Adv)"
                    Else
                        PrefixDesc = GetCustomerDetails(r("CusID")) & vbCrLf & "Advance_Available: " & Format(Advance, "0.00") & vbCrLf & "Amount_Payable: " & Format(DblPayable - Advance, "0.00")
                    End If


                    strRply = PrefixDesc & vbCrLf & strRply
                    ' Single quotes in the reply are doubled so the text stays one SQL string
                    ' literal.
                    strUpdate = "Update BillStatement set Message_Reply='" & Replace(strRply, "'", "''") & "' Where SN=" & SN & " and CusID=" & CusID
                    objDao.ExecuteDataset(strUpdate)
                Else
                    ' With no bill text, a customer holding an advance still gets the balance
                    ' header, followed by an empty line.
                    If Advance > 0 Then
                        PrefixDesc = GetCustomerDetails(r("CusID")) & vbCrLf & "Advance_Available: " & Format(Advance, "0.00") & vbCrLf & "Amount_Payable: " & Format(Advance - DblPayable, "0.00") & " (Adv)"
                        strRply = PrefixDesc & vbCrLf & strRply
                        strUpdate = "Update BillStatement set Message_Reply='" & Replace(strRply, "'", "''") & "' Where SN=" & SN & " and CusID=" & CusID
                        objDao.ExecuteDataset(strUpdate)
                    Else
                        ' With neither bill nor advance, '...' is stored so the row counts as
                        ' answered instead of being picked on every tick.
                        strUpdate = "Update BillStatement set Message_Reply='...' Where SN=" & SN & " and CusID=" & CusID
                        objDao.ExecuteDataset(strUpdate)
                    End If

                End If
            Next

            Dim BN As BSUtility = New BSUtility
            ' '0000÷00÷00' marks a billing whose BS date is not yet filled in. One such row is
            ' converted per tick from its eDate.
            Dim strQBill As String = "Select top 1 SN,CID,tDate,eDate,RNo from Billings Where tDate='0000÷00÷00' and eDate is not null"
            Dim dtbBill As DataTable = objDao.ExecuteDataTable(strQBill)
            For Each r As DataRow In dtbBill.Rows
                Dim strDateBS As String = BN.GetADToBS(r("eDate"))
                ' Stored dates use ÷ as separator, so the slashes from GetADToBS are swapped
                ' before writing.
                Dim strBillUpdate As String = "Update Billings set tDate='" & Replace(strDateBS, "/", "÷") & "' Where sn=" & r("sn") & " and CID=" & r("CID")
                objDao.ExecuteDataset(strBillUpdate)
                ' The advance entry with the same receipt number and customer gets the same
                ' converted date.
                strBillUpdate = "Update Advance set Date='" & Replace(strDateBS, "/", "÷") & "' Where Rno=" & r("Rno") & " and Cuid=" & r("CID")
                objDao.ExecuteDataset(strBillUpdate)

            Next
            If OnlineSMS Then
                Dim SMS As String = ""
                Dim strMobile As String = "00"
                Dim CID As Integer = 0
                Dim dateSent As String = ""
                ' Dates are compared as zero-padded yyyy/MM/dd text, so string order matches
                ' calendar order and only unsent messages dated today or later are read.
                Dim strStartDateEnd As String = Format(Now(), "yyyy/MM/dd")
                Dim strOut As String = "Select SmsInfo.SN,SmsInfo.CID,SmsInfo.Msg,SmsInfo.Date,smsInfo.Paid,CustomerInfo.Phone as Mobile,CustomerInfo.dName From CustomerInfo Inner join SmsInfo on CustomerInfo.SN=SmsInfo.cid Where SmsInfo.Sent=0 and Date>='" & strStartDateEnd & "'"
                Dim daOut As Dao = New Dao
                Dim dtb1 As DataTable = daOut.ExecuteDataTable(strOut)
                For Each r1 As DataRow In dtb1.Rows
                    Dim strDateBS As String = BN.GetADToBS(r1("Date"))
                    ' The message reads DEAR and the name, then the upper-cased message with the
                    ' paid amount to two decimals and the date with slashes, then THANK YOU! and
                    ' the sender line.
                    SMS = "DEAR " & UCase(r1("dName")) & vbCrLf & UCase(r1("Msg")) & " " & Format(r1("Paid"), "0.00") & " ON " & Replace(strDateBS, "÷", "/") & vbCrLf & "THANK YOU!" & vbCrLf & "-" & SMSSender
                    strMobile = r1("Mobile")
                    CID = r1("CID")
                    dateSent = Now()
                    ' The balance checked belongs to the CustomerID set by GetOnlineSMS. At 100 or
                    ' less nothing is queued and the row stays unsent for a later tick.
                    If GetCurrentBalance(CustomerID) > 100 Then
                        ' Only 10-character numbers starting 98, 97 or 96 are queued. Others keep
                        ' Sent=0 and are read again on every tick.
                        If Len(strMobile) = 10 And (Mid(strMobile, 1, 2) = "98" Or Mid(strMobile, 1, 2) = "97" Or Mid(strMobile, 1, 2) = "96") Then
                            Dim strInsert As String = "INSERT INTO SMS_OUT(Mobile_Number,Sent_Date,Sent_Status,SMS_Message,SMS_To_Send_Date,Customer_ID,RNO)  VALUES('" & Replace(strMobile, "'", "''") & "','" & dateSent & "',0,'" & Replace(SMS, "'", "''") & "','" & dateSent & "'," & CustomerID & ",0)"
                            Dim daInsert As NextDAO = New NextDAO
                            Debug.Print(strInsert)
                            daInsert.ExecuteDataset(strInsert)
                            ' The row is marked sent only after the SMS_OUT insert returns, so a
                            ' failed insert leaves it to be retried.
                            Dim sentstatus As String = "Update SmsInfo set [Sent]=1 Where sn=" & r1("SN").ToString
                            daOut.ExecuteDataset(sentstatus)
                        End If
                    End If

                Next
            End If
        Catch ex As Exception
            ' A failure ends the tick early, and any updates already made stay in place.
            LblDate.Text = "Totday: " & Now() & " [Server not connected.]"
        End Try
    End Sub
    ''' <summary>
    ''' Returns True if any NetSMS row has SendSMS equal to 1, and False when none does. With
    ''' several such rows, the last one decides CustomerID and SMSSender.
    ''' </summary>
    Function GetOnlineSMS() As Boolean
        Dim strSelect As String = "Select * from NetSMS"
        Dim objDao As Dao = New Dao
        Dim dtb As DataTable = objDao.ExecuteDataTable(strSelect)

        For Each r As DataRow In dtb.Rows
            If r("SendSMS").ToString = 1 Then
                CustomerID = Val(r("Customer_ID").ToString)
                SMSSender = GetSMSSender(CustomerID)
                GetOnlineSMS = True
            End If


        Next
    End Function
    Private Sub CmdRefresh_Click(sender As Object, e As EventArgs) Handles CmdRefresh.Click
        Try
            ' Reloads for whatever date is typed in TxtDate, and errors are ignored.
            LoadData(TxtDate.Text)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lists the statements for one exact date string, newest SN first, with a null reply shown
    ''' blank. Errors are swallowed, so the list may be empty or only partly filled.
    ''' </summary>
    Sub LoadData(ByVal StrDate As String)
        Try
            LstMember.Items.Clear()
            Dim objDao As Dao = New Dao
            Dim strSelect As String = "Select * from BillStatement Where Date='" & Replace(StrDate, "'", "''") & "' order by sn desc"
            Dim dtb As DataTable = objDao.ExecuteDataTable(strSelect)
            For Each r As DataRow In dtb.Rows
                Dim lstItem As ListViewItem
                Dim Message_Reply, Request As String
                Dim CusID As Integer, Mobile As String
                Dim SN As Integer = r("SN").ToString
                CusID = r("CusID").ToString
                Mobile = r("Mobile").ToString
                Request = r("Request").ToString
                Message_Reply = r("Message_Reply").ToString
                lstItem = LstMember.Items.Add(CStr(SN))
                lstItem.SubItems.Add(CStr(CusID))
                lstItem.SubItems.Add(Mobile)
                lstItem.SubItems.Add(Request)
                lstItem.SubItems.Add(Message_Reply)
            Next
        Catch ex As Exception

        End Try
    End Sub
End Class
