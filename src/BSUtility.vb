''' <summary>
''' Bikram Sambat (BS) dates. A BS date given as text is read by position (year 1-4, month 6-7,
''' day 9-10), so "/", "÷" or mixed separators all do; a BS date given back uses "÷", as the
''' stored dates do.
''' </summary>
Public Class BSUtility
    ' The days of each month, Baisakh to Chaitra, of the years 2000 to 2090 BS (the calendar's
    ' published table, as the npm package nepali-date-converter holds it).
    Private Const FirstYear As Integer = 2000
    ''' <summary>
    ''' Row Year - FirstYear holds year Year and entry MonthNo - 1 holds month MonthNo, so the 91
    ''' rows cover 2000 to 2090. A year outside them throws IndexOutOfRangeException as soon as its
    ''' row is read.
    ''' </summary>
    Private Shared ReadOnly MonthDays As Integer()() = {
        New Integer() {30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2000
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2001
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2002
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2003
        New Integer() {30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2004
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2005
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2006
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2007
        New Integer() {31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 29, 31}, ' 2008
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2009
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2010
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2011
        New Integer() {31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30}, ' 2012
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2013
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2014
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2015
        New Integer() {31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30}, ' 2016
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2017
        New Integer() {31, 32, 31, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2018
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2019
        New Integer() {31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2020
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2021
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30}, ' 2022
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2023
        New Integer() {31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2024
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2025
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2026
        New Integer() {30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2027
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2028
        New Integer() {31, 31, 32, 31, 32, 30, 30, 29, 30, 29, 30, 30}, ' 2029
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2030
        New Integer() {30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2031
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2032
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2033
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2034
        New Integer() {30, 32, 31, 32, 31, 31, 29, 30, 30, 29, 29, 31}, ' 2035
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2036
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2037
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2038
        New Integer() {31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30}, ' 2039
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2040
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2041
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2042
        New Integer() {31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30}, ' 2043
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2044
        New Integer() {31, 32, 31, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2045
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2046
        New Integer() {31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2047
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2048
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30}, ' 2049
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2050
        New Integer() {31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2051
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2052
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30}, ' 2053
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2054
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2055
        New Integer() {31, 31, 32, 31, 32, 30, 30, 29, 30, 29, 30, 30}, ' 2056
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2057
        New Integer() {30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2058
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2059
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2060
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2061
        New Integer() {30, 32, 31, 32, 31, 31, 29, 30, 29, 30, 29, 31}, ' 2062
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2063
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2064
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2065
        New Integer() {31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 29, 31}, ' 2066
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2067
        New Integer() {31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2068
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2069
        New Integer() {31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30}, ' 2070
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2071
        New Integer() {31, 32, 31, 32, 31, 30, 30, 29, 30, 29, 30, 30}, ' 2072
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2073
        New Integer() {31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2074
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2075
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30}, ' 2076
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2077
        New Integer() {31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2078
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2079
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30}, ' 2080
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2081
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2082
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2083
        New Integer() {31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31}, ' 2084
        New Integer() {30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31}, ' 2085
        New Integer() {31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30}, ' 2086
        New Integer() {31, 31, 32, 31, 31, 31, 30, 30, 29, 30, 30, 30}, ' 2087
        New Integer() {30, 31, 32, 32, 30, 31, 30, 30, 29, 30, 30, 30}, ' 2088
        New Integer() {30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 30, 30}, ' 2089
        New Integer() {30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 30, 30} ' 2090
    }
    ' 2000/01/01 BS fell on this AD day.
    Private Shared ReadOnly FirstDayAD As New Date(1943, 4, 14)

    ''' <summary>
    ''' The month lengths of one BS year: BSYear(2081).Month(4) is the days in Shrawan 2081.
    ''' </summary>
    Public Class BSYearMonths
        ''' <summary>
        ''' One row of MonthDays: twelve lengths with Baisakh at index 0. Month only reads it, and
        ''' nothing in this class writes to it.
        ''' </summary>
        Private ReadOnly Days As Integer()

        ''' <summary>
        ''' Friend, so code outside this assembly gets a BSYearMonths only from BSYear, which hands
        ''' it a row of the table.
        ''' </summary>
        Friend Sub New(ByVal YearDays As Integer())
            Days = YearDays
        End Sub

        ''' <summary>
        ''' MonthNo runs 1 to 12 and is shifted to the zero-based index, so 0 or 13 throws
        ''' IndexOutOfRangeException. For 2081, Month(3) reads entry 2, 31 days, and Month(4) reads
        ''' entry 3, 32 days.
        ''' </summary>
        Public Function Month(ByVal MonthNo As Integer) As Integer
            Return Days(MonthNo - 1)
        End Function
    End Class

    ''' <summary>
    ''' Year must lie in 2000 to 2090. Each call wraps the table row in a new BSYearMonths, so
    ''' GetADToBS makes two of them for every month it steps over.
    ''' </summary>
    Public Function BSYear(ByVal Year As Integer) As BSYearMonths
        Return New BSYearMonths(MonthDays(Year - FirstYear))
    End Function

    Public Function GetADToBS(ByVal ADDate As Date) As String
        ' Counts whole days from FirstDayAD, and .Date drops the time of day, so 10:30 converts
        ' the same as midnight. The loop then takes off whole months from Baisakh 2000 until fewer
        ' days are left than the current month has. What remains is the zero-based day within that
        ' month.
        Dim Days As Integer = (ADDate.Date - FirstDayAD).Days
        ' A day before FirstDayAD has no row in the table, so it is refused before the walk
        ' starts.
        If Days < 0 Then Throw New ArgumentOutOfRangeException("ADDate", "Before 2000 BS.")
        Dim Year As Integer = FirstYear
        Dim MonthNo As Integer = 1
        ' Example: 30 days after FirstDayAD, 30 is not below the 30 days of Baisakh 2000, so 30 is
        ' taken off and MonthNo becomes 2 with 0 left, giving 2000÷02÷01. Past the last day of
        ' 2090 the walk reaches row 2091 and throws IndexOutOfRangeException.
        Do While Days >= BSYear(Year).Month(MonthNo)
            Days -= BSYear(Year).Month(MonthNo)
            MonthNo += 1
            If MonthNo > 12 Then
                MonthNo = 1
                Year += 1
            End If
        Loop
        ' Days + 1 turns the zero-based remainder into the day of the month. Format pads to 4, 2
        ' and 2 digits, for example 2081÷03÷31, which is the form MonthCount and DayCount read
        ' back by position.
        Return Format(Year, "0000") & "÷" & Format(MonthNo, "00") & "÷" & Format(Days + 1, "00")
    End Function

    ''' <summary>
    ''' Whole calendar months from EarlierDate to LaterDate: 0 in the same month.
    ''' </summary>
    Public Function GetDateDiffInMonthForBS(ByVal LaterDate As String, ByVal EarlierDate As String) As Integer
        ' MonthCount turns each date into year*12+month, so the day is ignored. For example,
        ' 2083/08/15 less 2082÷11/30 is (2083*12+8) - (2082*12+11) = 9, and any two days of one
        ' month give 0. The result is negative when LaterDate is the earlier one.
        Return MonthCount(LaterDate) - MonthCount(EarlierDate)
    End Function

    ''' <summary>
    ''' Days from FromDate to ToDate, positive when ToDate is later.
    ''' </summary>
    Public Function DateDiffInDaysForBS(ByVal FromDate As String, ByVal ToDate As String) As Integer
        ' Both dates become day numbers counted from the table's start. 2081/12/31 counts 30 days
        ' plus the first eleven months of 2081 (335 days), while 2082÷01÷01 counts all of 2081
        ' (366 days). The earlier years are the same in both, so the difference is 1.
        Return DayCount(ToDate) - DayCount(FromDate)
    End Function

    Private Function MonthCount(ByVal BSDate As String) As Integer
        ' Val reads the digits at positions 1-4 and 6-7 and stops at any other character, so
        ' positions 5 and 8 may hold any separator. Its Double result is narrowed to Integer on
        ' return.
        Return Val(Left(BSDate, 4)) * 12 + Val(Mid(BSDate, 6, 2))
    End Function

    ' Days from 2000/01/01 BS.
    Private Function DayCount(ByVal BSDate As String) As Integer
        Dim Year As Integer = Val(Left(BSDate, 4))
        ' The day is taken zero-based, so day 01 adds nothing; it is not checked against the
        ' month's length.
        Dim Days As Integer = Val(Mid(BSDate, 9, 2)) - 1
        ' Adds every whole year before Year. The loop does not run for 2000, and a year past 2090
        ' throws IndexOutOfRangeException once a row beyond the table is read.
        For Y As Integer = FirstYear To Year - 1
            Days += MonthDays(Y - FirstYear).Sum()
        Next
        ' Then adds the months before the date's own month in that year; for month 01 this loop
        ' does not run.
        For M As Integer = 1 To Val(Mid(BSDate, 6, 2)) - 1
            Days += BSYear(Year).Month(M)
        Next
        Return Days
    End Function
End Class
