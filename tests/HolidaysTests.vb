''' <summary>
''' TelvoTro.Holidays: trading days and federal workdays, the holiday lists and AddWorkDays.
''' Weekdays of the dates below were counted from 1 Jan 2026, a Thursday.
''' </summary>
Public Class HolidaysTests
    Private ReadOnly Hol As New TelvoTro.Holidays

    <Theory>
    <InlineData("2026-12-15", True)>
    <InlineData("2026-12-12", False)>
    <InlineData("2026-12-13", False)>
    <InlineData("2026-12-25", False)>
    Public Sub DetTradeDayIsFalseOnWeekendsAndHolidays(ByVal Day As String, ByVal Expected As Boolean)
        Assert.Equal(Expected, Hol.DetTradeDay(Date.Parse(Day)))
    End Sub

    ' Observed dates: a Saturday holiday moves to Friday, a Sunday one to Monday; the Monday
    ' holidays are the 3rd (Jan, Feb), last (May) or 1st (Sep) Monday; Thanksgiving the 4th Thursday.
    ' Trading closes on Good Friday but not on Columbus or Veterans Day, which are federal holidays.
    <Theory>
    <InlineData("2027-01-01", False, False)>
    <InlineData("2021-12-31", False, False)>
    <InlineData("2026-01-19", False, False)>
    <InlineData("2026-01-20", True, True)>
    <InlineData("2026-02-16", False, False)>
    <InlineData("2026-04-03", False, True)>
    <InlineData("2024-03-29", False, True)>
    <InlineData("2024-03-28", True, True)>
    <InlineData("2026-05-25", False, False)>
    <InlineData("2026-07-03", False, False)>
    <InlineData("2026-09-07", False, False)>
    <InlineData("2026-10-12", True, False)>
    <InlineData("2026-11-11", True, False)>
    <InlineData("2026-11-26", False, False)>
    <InlineData("2012-10-29", False, True)>
    <InlineData("2018-12-05", False, False)>
    Public Sub TradeDaysAndFederalWorkdays(ByVal Day As String, ByVal TradeDay As Boolean, ByVal FedWorkDay As Boolean)
        Dim D As Date = Date.Parse(Day).AddHours(14)
        Assert.Equal(TradeDay, Hol.DetTradeDay(D))
        Assert.Equal(FedWorkDay, Hol.DetFedWorkDay(D))
    End Sub

    ' Each slot holds the latest observance on or before the given date.
    <Fact>
    Public Sub HolidayListsHoldTheLatestObservances()
        Dim Trade() As String = {"2026-01-01", "2026-01-19", "2026-02-16", "2026-04-03", "2026-05-25",
                                 "2026-07-03", "2026-09-07", "2026-11-26", "2026-12-25"}
        Dim Fed() As String = {"2026-01-01", "2026-01-19", "2026-02-16", "2026-05-25", "2026-07-03",
                               "2026-09-07", "2026-10-12", "2026-11-11", "2026-11-26", "2026-12-25"}
        Dim Hols() As TelvoTro.Holidays.HolidayStruct = Hol.CalcHolidays(New Date(2026, 12, 31))
        For x As Integer = 0 To Trade.Length - 1
            Assert.Equal(Date.Parse(Trade(x)), Hols(x).HolidayDate)
        Next
        Hols = Hol.CalcFedHolidays(New Date(2026, 12, 31))
        For x As Integer = 0 To Fed.Length - 1
            Assert.Equal(Date.Parse(Fed(x)), Hols(x).HolidayDate)
        Next
        ' Before this year's MLK day and Christmas, last year's (1 Jan 2025 was a Wednesday).
        Hols = Hol.CalcHolidays(New Date(2026, 1, 10))
        Assert.Equal(New Date(2025, 1, 20), Hols(1).HolidayDate)
        Assert.Equal(New Date(2025, 12, 25), Hols(8).HolidayDate)
    End Sub

    <Theory>
    <InlineData("2026-12-11", 1, "2026-12-14")>
    <InlineData("2026-12-24", 1, "2026-12-28")>
    <InlineData("2026-04-02", 1, "2026-04-06")>
    <InlineData("2026-12-12", 0, "2026-12-14")>
    <InlineData("2026-12-28", -1, "2026-12-24")>
    <InlineData("2026-12-15", -3, "2026-12-10")>
    <InlineData("2026-12-21", 5, "2026-12-29")>
    Public Sub AddWorkDaysStepsOverWeekendsAndHolidays(ByVal Start As String, ByVal Days As Integer, ByVal Expected As String)
        Assert.Equal(Date.Parse(Expected), Hol.AddWorkDays(Date.Parse(Start), Days))
    End Sub
End Class
