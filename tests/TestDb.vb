Imports System.Reflection

' The tests share one database and the program's module state, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: sets up rows through the program's own Dao, and opens and ticks the Services form.
''' </summary>
Module TestDb
    Public ReadOnly Today As String = Format(Now, "yyyy/MM/dd")

    ' Runs the statements in one transaction and fails the test when they fail.
    Public Sub Run(ParamArray sqls As String())
        Dim res As DbResult = New Dao().ExecuteAsBatch(sqls.ToList())
        Assert.True(res.ErrorCode = "0", res.Msg)
    End Sub

    Public Function Value(sql As String) As String
        Return New Dao().GetSingleResult(sql)
    End Function

    ' Empties both catalogs and the module state that Services_Load sets.
    Public Sub Clear()
        Run("DELETE FROM BillStatement", "DELETE FROM Billings", "DELETE FROM Advance", "DELETE FROM CustomerInfo",
            "DELETE FROM tblfinerate", "DELETE FROM MinimumSetting", "DELETE FROM NetSMS", "DELETE FROM SmsInfo",
            "DELETE FROM ServiceCallServiceTypes", "DELETE FROM Parewa_sms.SMS_OUT", "DELETE FROM Parewa_sms.DATABASE_SETTING")
        OnlineSMS = False
        SMSSender = ""
        CriticalMsg = ""
    End Sub

    Public Function Open() As Services
        Dim form As New Services
        form.Show()
        Return form
    End Function

    ' One tick of the form's own timer, as the message loop raises it.
    Public Sub Tick(form As Services)
        GetType(Timer).GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.Timer1, {EventArgs.Empty})
    End Sub
End Module
