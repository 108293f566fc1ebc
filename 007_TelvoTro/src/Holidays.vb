''' <summary>
''' Decides whether a date is a trading day or a federal work day, and moves a date forward or
''' backward by a count of trading days. CalcHolidays and CalcFedHolidays each build an array of
''' named holidays in a fixed index order. Each entry is the most recent observed occurrence on or
''' before the input date: it is computed for the input's year and falls back to the previous year
''' when that lands later. DetTradeDay and DetFedWorkDay reject weekends, then test the input
''' against the matching array and a few fixed dates. AddWorkDays calls DetTradeDay one day at a
''' time, and the class keeps no state between calls, so the methods can be called in any order.
''' </summary>
Public Class Holidays
    ''' <summary>
    ''' Equals the number of entries CalcHolidays fills (indexes 0 to 8), which is also the upper
    ''' bound DetTradeDay loops to.
    ''' </summary>
    Public Const NUMHOLS As Integer = 9
    ''' <summary>
    ''' Equals the number of entries CalcFedHolidays fills (indexes 0 to 9), which is also the upper
    ''' bound DetFedWorkDay loops to; CalcHolidays also uses it to size its array.
    ''' </summary>
    Public Const NUMFEDHOLS As Integer = 10
    ' If the given day is weekend or holiday, return false. Otherwise, return true.
    Public Function DetTradeDay(ByVal InDate As Date) As Boolean
        ' Starts true, and each later check can only clear it, so any one failing test makes the
        ' day a non-trading day. A weekend therefore stays false even though the holiday lookup
        ' below still runs.
        Dim Result As Boolean = True

        Dim HolidayArr As HolidayStruct()

        ' There is no early return here, so a weekend still pays for the full holiday calculation
        ' below.
        If InDate.DayOfWeek = DayOfWeek.Saturday Or InDate.DayOfWeek = DayOfWeek.Sunday Then
            Result = False
        End If

        ' Every entry returned is the latest observed date on or before InDate. If InDate is
        ' itself a holiday, the matching entry equals InDate, so a simple equality test below is
        ' enough to detect it.
        HolidayArr = CalcHolidays(InDate)

        Dim x As Integer
        If HolidayArr IsNot Nothing Then
            ' Indexes 0 to 8 are exactly the nine slots CalcHolidays fills; the loop bound and
            ' that fill order must change together.
            For x = 0 To 8
                ' Comparing short date strings ignores any time of day on InDate, so a date
                ' carrying a clock time still matches the holiday.
                If HolidayArr(x).HolidayDate.ToShortDateString = InDate.ToShortDateString Then
                    Result = False
                    Exit For
                End If
            Next

        End If

        ' Fixed closure dates that no calendar rule produces are checked last and can only turn
        ' the result false.
        If IsSpecialDay(InDate) = True Then
            Result = False
        End If

        Return Result
    End Function

    ' If the given day is weekend or holiday, return false. Otherwise, return true.
    Public Function DetFedWorkDay(ByVal InDate As Date) As Boolean
        ' Follows the same pattern as DetTradeDay, but uses the federal holiday list, and the only
        ' fixed date it checks is the single one tested below.
        Dim Result As Boolean = True

        If InDate.DayOfWeek = DayOfWeek.Saturday Or InDate.DayOfWeek = DayOfWeek.Sunday Then
            Result = False
        End If

        Dim HolidayArr As HolidayStruct()

        ' The federal list has ten entries, including Columbus Day and Veterans Day. It has no
        ' Good Friday, and it keeps the New Year's date that CalcHolidays drops for 2010.
        HolidayArr = CalcFedHolidays(InDate)
        Dim x As Integer

        If HolidayArr IsNot Nothing Then
            ' Indexes 0 to 9 match the ten slots CalcFedHolidays fills, in its fixed order.
            For x = 0 To 9
                If HolidayArr(x).HolidayDate.ToShortDateString = InDate.ToShortDateString Then

                    Result = False
                    Exit For
                End If
            Next

        End If
        ' Compares only the date part, so any time of day on InDate is ignored for this fixed
        ' non-work date.
        If Date.Compare(InDate.Date, #12/5/2018#) = 0 Then
            Result = False
        End If

        Return Result
    End Function

    ' A structure to hold the Holiday struct.
    Public Structure HolidayStruct
        ''' <summary>
        ''' Holds the observed date, after any weekend shift, or the default Date when an entry is
        ''' cleared or a Good Friday year is outside the table.
        ''' </summary>
        Dim HolidayDate As Date
        ''' <summary>
        ''' A display label only; none of the lookups in this class read it.
        ''' </summary>
        Dim HolidayName As String
    End Structure

    ' Return a struct array of the trading holidays on or before the given date.
    Public Function CalcHolidays(ByVal InDate As Date) As HolidayStruct()

        ' NextYrDate is reused as the working result for every holiday in turn, and CalcDate holds
        ' the first day of the month for the weekday-based holidays.
        Dim NextYrDate, CalcDate As Date
        Dim InYr, PrevYr, NextYr As Integer
        ' Entries are written in a fixed order (0 New Year's through 8 Christmas), which
        ' DetTradeDay's loop depends on.
        Dim HolArr(NUMFEDHOLS - 1) As HolidayStruct

        ' Round-tripping through the short date string drops the time of day. Without this,
        ' DateDiff day counts would compare against a mid-day value and not a whole calendar date.
        InDate = InDate.ToShortDateString
        InYr = InDate.Year
        PrevYr = InDate.Year - 1
        NextYr = InDate.Year + 1

        ' New year's day.
        NextYrDate = New Date(NextYr, 1, 1)
        ' A Saturday holiday is observed the Friday before. This check runs first, and the Friday
        ' it produces cannot trigger the Sunday check below.
        If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
        End If

        ' A Sunday holiday is observed the Monday after.
        If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
        End If
        ' Starts from next year's Jan 1 because a Saturday Jan 1 is observed on Dec 31 of InDate's
        ' year. For example, InDate Dec 31 2021: Jan 1 2022 is a Saturday, giving Dec 31 2021, and
        ' DateDiff is 0, so it is kept and matches. For a later date, this year's Jan 1 is used
        ' instead.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            NextYrDate = New Date(InYr, 1, 1)
            If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
            End If

            If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
            End If
        End If

        ' A second fallback for dates before this year's observed New Year's. For example, InDate
        ' Jan 1 2017 is a Sunday, so this year's date becomes Jan 2 2017, which is after InDate;
        ' the code then uses Jan 1 2016, a Friday.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            NextYrDate = New Date(PrevYr, 1, 1)
            If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
            End If

            If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
            End If
        End If
        ' Jan 1 2011 fell on a Saturday, so the shift above yields Friday Dec 31 2010. The trading
        ' list stores the default Date instead, so that Friday is not treated as a trading
        ' holiday, while CalcFedHolidays keeps it.
        If NextYrDate <> #12/31/2010# Then
            HolArr(0).HolidayDate = NextYrDate
        Else
            HolArr(0).HolidayDate = Nothing
        End If

        ' The name is set even when the date was cleared above.
        HolArr(0).HolidayName = "New Year's Day"

        ' Martin Luthor King Day.

        CalcDate = New Date(InYr, 1, 1)

        ' Third Monday of January, looked up from the weekday of Jan 1. For example, if Jan 1 is a
        ' Tuesday, the Mondays fall on the 7th, 14th and 21st, so the 21st is used; if Jan 1 is a
        ' Monday, the 15th is used.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 1, 16)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 1, 15)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 1, 21)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 1, 20)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 1, 19)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 1, 18)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 1, 17)
        End If

        ' If this year's date is still ahead of InDate, for example InDate Jan 5, the previous
        ' year's third Monday is used, keeping the entry on or before InDate.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then

            CalcDate = New Date(PrevYr, 1, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 1, 16)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 1, 15)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 1, 21)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 1, 20)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 1, 19)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 1, 18)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 1, 17)
            End If
        End If

        ' Index 1 is fixed for this holiday in the trading list.
        HolArr(1).HolidayDate = NextYrDate
        HolArr(1).HolidayName = "Martin Luthor King Day"

        ' Presidents day.

        CalcDate = New Date(InYr, 2, 1)

        ' Third Monday of February, using the same day offsets as the January table above, applied
        ' to Feb 1.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 2, 16)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 2, 15)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 2, 21)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 2, 20)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 2, 19)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 2, 18)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 2, 17)
        End If

        ' Falls back to last February when InDate comes before this year's third Monday.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then

            CalcDate = New Date(PrevYr, 2, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 2, 16)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 2, 15)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 2, 21)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 2, 20)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 2, 19)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 2, 18)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 2, 17)
            End If
        End If

        ' Index 2 is fixed for this holiday in the trading list.
        HolArr(2).HolidayDate = NextYrDate
        HolArr(2).HolidayName = "President's Day"

        ' Good Friday.

        NextYrDate = Nothing

        ' Good Friday is taken from a fixed table for 2000 to 2030 and is not calculated. For a
        ' year outside that range, NextYrDate stays at the default Date set just above.
        Select Case InYr
            Case 2000
                NextYrDate = #4/21/2000#
            Case 2001
                NextYrDate = #4/13/2001#
            Case 2002
                NextYrDate = #3/29/2002#
            Case 2003
                NextYrDate = #4/18/2003#
            Case 2004
                NextYrDate = #4/9/2004#
            Case 2005
                NextYrDate = #3/25/2005#
            Case 2006
                NextYrDate = #4/14/2006#
            Case 2007
                NextYrDate = #4/6/2007#
            Case 2008
                NextYrDate = #3/21/2008#
            Case 2009
                NextYrDate = #4/10/2009#
            Case 2010
                NextYrDate = #4/2/2010#
            Case 2011
                NextYrDate = #4/22/2011#
            Case 2012
                NextYrDate = #4/6/2012#
            Case 2013
                NextYrDate = #3/29/2013#
            Case 2014
                NextYrDate = #4/18/2014#
            Case 2015
                NextYrDate = #4/3/2015#
            Case 2016
                NextYrDate = #3/25/2016#
            Case 2017
                NextYrDate = #4/14/2017#
            Case 2018
                NextYrDate = #3/30/2018#
            Case 2019
                NextYrDate = #4/19/2019#
            Case 2020
                NextYrDate = #4/10/2020#
            Case 2021
                NextYrDate = #4/2/2021#
            Case 2022
                NextYrDate = #4/15/2022#
            Case 2023
                NextYrDate = #4/7/2023#
            Case 2024
                NextYrDate = #3/29/2024#
            Case 2025
                NextYrDate = #4/18/2025#
            Case 2026
                NextYrDate = #4/3/2026#
            Case 2027
                NextYrDate = #3/26/2027#
            Case 2028
                NextYrDate = #4/14/2028#
            Case 2029
                NextYrDate = #3/30/2029#
            Case 2030
                NextYrDate = #4/19/2030#
        End Select

        ' With an out-of-range year, the default Date lies before InDate, so DateDiff is negative
        ' and no fallback happens. The entry then stays at the default and never matches a real
        ' input.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then

            NextYrDate = Nothing
            Select Case PrevYr
                Case 2000
                    NextYrDate = #4/21/2000#
                Case 2001
                    NextYrDate = #4/13/2001#
                Case 2002
                    NextYrDate = #3/29/2002#
                Case 2003
                    NextYrDate = #4/18/2003#
                Case 2004
                    NextYrDate = #4/9/2004#
                Case 2005
                    NextYrDate = #3/25/2005#
                Case 2006
                    NextYrDate = #4/14/2006#
                Case 2007
                    NextYrDate = #4/6/2007#
                Case 2008
                    NextYrDate = #3/21/2008#
                Case 2009
                    NextYrDate = #4/10/2009#
                Case 2010
                    NextYrDate = #4/2/2010#
                Case 2011
                    NextYrDate = #4/22/2011#
                Case 2012
                    NextYrDate = #4/6/2012#
                Case 2013
                    NextYrDate = #3/29/2013#
                Case 2014
                    NextYrDate = #4/18/2014#
                Case 2015
                    NextYrDate = #4/3/2015#
                Case 2016
                    NextYrDate = #3/25/2016#
                Case 2017
                    NextYrDate = #4/14/2017#
                Case 2018
                    NextYrDate = #3/30/2018#
                Case 2019
                    NextYrDate = #4/19/2019#
                Case 2020
                    NextYrDate = #4/10/2020#
                Case 2021
                    NextYrDate = #4/2/2021#
                Case 2022
                    NextYrDate = #4/15/2022#
                Case 2023
                    NextYrDate = #4/7/2023#
                Case 2024
                    NextYrDate = #3/29/2024#
                Case 2025
                    NextYrDate = #4/18/2025#
                Case 2026
                    NextYrDate = #4/3/2026#
                Case 2027
                    NextYrDate = #3/26/2027#
                Case 2028
                    NextYrDate = #4/14/2028#
                Case 2029
                    NextYrDate = #3/30/2029#
                Case 2030
                    NextYrDate = #4/19/2030#
            End Select
        End If

        ' The result is stored even when neither lookup found the year.
        HolArr(3).HolidayDate = NextYrDate
        HolArr(3).HolidayName = "Good Friday"

        ' Memorial Day.

        CalcDate = New Date(InYr, 5, 1)

        ' Last Monday of May, found from the weekday of May 1. For example, if May 1 is a
        ' Saturday, the Mondays are the 3rd, 10th, 17th, 24th and 31st, so the 31st is used; if it
        ' is a Sunday, the 30th is used.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 5, 30)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 5, 29)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 5, 28)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 5, 27)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 5, 26)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 5, 25)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 5, 31)
        End If

        ' Before late May, the entry becomes the previous year's Memorial Day.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then

            CalcDate = New Date(PrevYr, 5, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 5, 30)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 5, 29)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 5, 28)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 5, 27)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 5, 26)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 5, 25)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 5, 31)
            End If
        End If

        ' Index 4 is fixed for this holiday in the trading list.
        HolArr(4).HolidayDate = NextYrDate
        HolArr(4).HolidayName = "Memorial Day"

        ' Independence Day.

        NextYrDate = New Date(InYr, 7, 4)

        ' July 4 is shifted for weekends the same way as New Year's. For example, July 4 2020 was
        ' a Saturday, observed Friday July 3; July 4 2021 was a Sunday, observed Monday July 5.
        If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
        End If
        If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
        End If

        ' For dates before this year's observed July 4, the previous year's observed date is used,
        ' with the same weekend shift.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then

            NextYrDate = New Date(PrevYr, 7, 4)
            If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
            End If
            If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
            End If
        End If

        ' Index 5 is fixed for this holiday in the trading list.
        HolArr(5).HolidayDate = NextYrDate
        HolArr(5).HolidayName = "Independance Day"

        ' Labor Day.

        CalcDate = New Date(InYr, 9, 1)

        ' First Monday of September. If Sept 1 is a Monday, that day is used; otherwise it is the
        ' next Monday, for example the 2nd when Sept 1 is a Sunday.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 9, 2)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 9, 1)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 9, 7)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 9, 6)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 9, 5)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 9, 4)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 9, 3)
        End If

        ' Falls back to the previous September when InDate is earlier in the year.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then

            CalcDate = New Date(PrevYr, 9, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 9, 2)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 9, 1)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 9, 7)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 9, 6)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 9, 5)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 9, 4)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 9, 3)
            End If
        End If

        ' Index 6 is fixed for this holiday in the trading list.
        HolArr(6).HolidayDate = NextYrDate
        HolArr(6).HolidayName = "Labor Day"

        ' Thanksgiving

        CalcDate = New Date(InYr, 11, 1)

        ' Fourth Thursday of November, found from the weekday of Nov 1. For example, if Nov 1 is a
        ' Friday, the Thursdays are the 7th, 14th, 21st and 28th, so the 28th is used; if Nov 1 is
        ' a Thursday, the 22nd is used.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 11, 26)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 11, 25)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 11, 24)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 11, 23)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 11, 22)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 11, 28)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 11, 27)
        End If

        ' Dates before this year's Thanksgiving use the previous year's.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then

            CalcDate = New Date(PrevYr, 11, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 11, 26)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 11, 25)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 11, 24)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 11, 23)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 11, 22)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 11, 28)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 11, 27)
            End If

        End If

        ' Index 7 is fixed for this holiday in the trading list.
        HolArr(7).HolidayDate = NextYrDate
        HolArr(7).HolidayName = "Thanksgiving Day"

        ' Christmas Day.

        NextYrDate = New Date(InYr, 12, 25)

        ' Weekend shift as for July 4. For example, Dec 25 2022 was a Sunday, observed Monday Dec
        ' 26.
        If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
        End If
        If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
        End If

        ' Only dates before this year's observed Christmas fall back to last year's.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then

            NextYrDate = New Date(PrevYr, 12, 25)
            If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
            End If
            If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
            End If
        End If

        HolArr(8).HolidayDate = NextYrDate
        HolArr(8).HolidayName = "Christmas Day"

        ' Callers read the entries by index, so the order above is part of the contract.
        Return HolArr

    End Function

    ''' <summary>
    ''' Lists fixed closure dates that the calendar rules cannot produce. Only the date part is
    ''' compared, so a time of day on the input does not matter.
    ''' </summary>
    Private Function IsSpecialDay(ByVal Indate As Date) As Boolean
        Dim Result As Boolean = False
        If Indate.Date = #1/2/2007# Then
            Result = True
        End If
        If Indate.Date = #10/29/2012# Then
            Result = True
        End If
        If Indate.Date = #10/30/2012# Then
            Result = True
        End If
        If Indate.Date = #12/5/2018# Then
            Result = True
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Moves WDate by AddDays trading days, positive forward and negative backward, skipping
    ''' weekends, holidays and special days through DetTradeDay. Each check recomputes the holiday
    ''' list for that date.
    ''' </summary>
    Public Function AddWorkDays(ByVal WDate As Date, ByVal AddDays As Integer) As Date
        Dim DaysAdded As Integer = 0

        ' A non-trading start date is first rolled forward to the next trading day, even when
        ' AddDays is negative. For example, Saturday with AddDays -1 rolls to Monday, then steps
        ' back to Friday. With AddDays 0, the rolled date is returned.
        If DetTradeDay(WDate) = False Then
            WDate = WDate.AddDays(1)
            Do Until DetTradeDay(WDate) = True
                WDate = WDate.AddDays(1)
            Loop
        End If

        If AddDays >= 0 Then
            ' Each pass advances at least one day, then keeps going until it reaches a trading
            ' day, counting one per trading day reached. For example, Thursday Dec 23 2021 plus 1
            ' passes Dec 24 (observed Christmas) and the weekend, and lands on Monday Dec 27.
            Do Until DaysAdded >= AddDays
                WDate = WDate.AddDays(1)

                Do Until DetTradeDay(WDate) = True
                    WDate = WDate.AddDays(1)
                Loop
                DaysAdded = DaysAdded + 1
            Loop
        Else
            ' DaysAdded counts down from 0 to AddDays; each step moves back one day, then keeps
            ' moving back past non-trading days. For example, Wednesday with -2 gives Monday when
            ' neither day is a holiday.
            Do While DaysAdded > AddDays
                WDate = WDate.AddDays(-1)
                Do Until DetTradeDay(WDate) = True
                    WDate = WDate.AddDays(-1)
                Loop
                DaysAdded = DaysAdded - 1
            Loop
        End If


        ' The result is always a trading day.
        Return WDate
    End Function

    ''' <summary>
    ''' Builds the federal holiday list the same way as CalcHolidays: each entry is the latest
    ''' observed date on or before InDate, with previous-year fallback. It has ten entries in fixed
    ''' order, adding Columbus Day and Veterans Day and omitting Good Friday.
    ''' </summary>
    Public Function CalcFedHolidays(ByVal InDate As Date) As HolidayStruct()
        Dim NextYrDate, CalcDate As Date
        Dim InYr, PrevYr, NextYr As Integer
        ' Declares indexes 0 to 10; DetFedWorkDay reads only 0 to 9, which are the slots filled
        ' below.
        Dim HolArr(10) As HolidayStruct

        ' Drops the time of day so the DateDiff day counts below compare whole calendar dates.
        InDate = InDate.ToShortDateString
        InYr = InDate.Year
        PrevYr = InDate.Year - 1
        NextYr = InDate.Year + 1

        ' New year's day.
        NextYrDate = New Date(NextYr, 1, 1)
        If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
        End If

        If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
        End If
        ' Same three-step New Year's search as in CalcHolidays: next year's observed date, then
        ' this year's, then the previous year's, keeping the first that is not after InDate.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            NextYrDate = New Date(InYr, 1, 1)
            If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
            End If

            If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
            End If
        End If
        ' Falls back to the previous year's observed Jan 1 when even this year's lies after
        ' InDate.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            NextYrDate = New Date(PrevYr, 1, 1)
            If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
            End If

            If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
            End If
        End If
        ' Federal offices observed New Year's Day 2011 on Dec 31 2010, so it stays in the federal list.
        HolArr(0).HolidayDate = NextYrDate

        ' Unlike the trading list, no date is cleared here, so the result of the weekend shift is
        ' always stored.
        HolArr(0).HolidayName = "New Year's Day"

        ' Martin Luthor King Day.

        CalcDate = New Date(InYr, 1, 1)

        ' Third Monday of January, using the same weekday table as the trading list; for example,
        ' if Jan 1 is a Sunday, the 16th is used.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 1, 16)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 1, 15)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 1, 21)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 1, 20)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 1, 19)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 1, 18)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 1, 17)
        End If

        ' Dates before this year's third Monday take the previous year's.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            CalcDate = New Date(PrevYr, 1, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 1, 16)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 1, 15)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 1, 21)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 1, 20)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 1, 19)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 1, 18)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 1, 17)
            End If
        End If


        HolArr(1).HolidayDate = NextYrDate
        HolArr(1).HolidayName = "Martin Luthor King Day"

        ' Presidents day.

        CalcDate = New Date(InYr, 2, 1)

        ' Third Monday of February, with the same offsets as January.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 2, 16)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 2, 15)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 2, 21)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 2, 20)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 2, 19)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 2, 18)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 2, 17)
        End If
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            CalcDate = New Date(PrevYr, 2, 1)
            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 2, 16)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 2, 15)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 2, 21)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 2, 20)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 2, 19)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 2, 18)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 2, 17)
            End If
        End If

        HolArr(2).HolidayDate = NextYrDate
        HolArr(2).HolidayName = "President's Day"

        ' Memorial Day.

        CalcDate = New Date(InYr, 5, 1)

        ' Last Monday of May; the Saturday case gives the 31st because May then has five Mondays.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 5, 30)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 5, 29)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 5, 28)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 5, 27)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 5, 26)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 5, 25)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 5, 31)
        End If
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            CalcDate = New Date(PrevYr, 5, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 5, 30)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 5, 29)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 5, 28)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 5, 27)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 5, 26)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 5, 25)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 5, 31)
            End If
        End If

        HolArr(3).HolidayDate = NextYrDate
        HolArr(3).HolidayName = "Memorial Day"

        ' Independence Day.

        NextYrDate = New Date(InYr, 7, 4)

        ' July 4 with the Saturday-to-Friday and Sunday-to-Monday shifts.
        If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
        End If
        If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
        End If

        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            NextYrDate = New Date(PrevYr, 7, 4)
            If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
            End If
            If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
            End If
        End If

        HolArr(4).HolidayDate = NextYrDate
        HolArr(4).HolidayName = "Independance Day"

        ' Labor Day.

        CalcDate = New Date(InYr, 9, 1)

        ' First Monday of September, as in CalcHolidays.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 9, 2)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 9, 1)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 9, 7)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 9, 6)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 9, 5)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 9, 4)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 9, 3)
        End If
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            CalcDate = New Date(PrevYr, 9, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 9, 2)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 9, 1)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 9, 7)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 9, 6)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 9, 5)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 9, 4)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 9, 3)
            End If
        End If

        HolArr(5).HolidayDate = NextYrDate
        HolArr(5).HolidayName = "Labor Day"

        ' Columbus Day
        CalcDate = New Date(InYr, 10, 1)

        ' Second Monday of October, from the weekday of Oct 1. For example, if Oct 1 is a Tuesday,
        ' the Mondays are the 7th and 14th, so the 14th is used; if Oct 1 is a Monday, the 8th is
        ' used.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 10, 9)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 10, 8)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 10, 14)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 10, 13)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 10, 12)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 10, 11)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 10, 10)
        End If
        ' Before this year's second Monday of October, the previous year's is used.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            CalcDate = New Date(PrevYr, 10, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 10, 9)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 10, 8)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 10, 14)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 10, 13)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 10, 12)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 10, 11)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 10, 10)
            End If
        End If

        ' Index 6 here is Columbus Day, so the federal indexes differ from the trading list from
        ' this point on.
        HolArr(6).HolidayDate = NextYrDate
        HolArr(6).HolidayName = "Columbus Day"

        ' Veterans Day
        NextYrDate = New Date(InYr, 11, 11)

        ' Nov 11 gets the weekend shift. For example, Nov 11 2023 was a Saturday, observed Friday
        ' Nov 10.
        If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
        End If
        If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
        End If

        ' Dates before this year's observed Nov 11 use the previous year's, shifted the same way.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            NextYrDate = New Date(PrevYr, 11, 11)
            If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
            End If

            If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
            End If
        End If

        HolArr(7).HolidayDate = NextYrDate
        HolArr(7).HolidayName = "Veterans Day"


        ' Thanksgiving

        CalcDate = New Date(InYr, 11, 1)

        ' Fourth Thursday of November, using the same table as the trading list.
        If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = New Date(InYr, 11, 26)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
            NextYrDate = New Date(InYr, 11, 25)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
            NextYrDate = New Date(InYr, 11, 24)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
            NextYrDate = New Date(InYr, 11, 23)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
            NextYrDate = New Date(InYr, 11, 22)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
            NextYrDate = New Date(InYr, 11, 28)
        ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = New Date(InYr, 11, 27)
        End If


        ' Falls back to the previous November's fourth Thursday for earlier dates.
        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            CalcDate = New Date(PrevYr, 11, 1)

            If CalcDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = New Date(PrevYr, 11, 26)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Monday Then
                NextYrDate = New Date(PrevYr, 11, 25)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Tuesday Then
                NextYrDate = New Date(PrevYr, 11, 24)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Wednesday Then
                NextYrDate = New Date(PrevYr, 11, 23)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Thursday Then
                NextYrDate = New Date(PrevYr, 11, 22)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Friday Then
                NextYrDate = New Date(PrevYr, 11, 28)
            ElseIf CalcDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = New Date(PrevYr, 11, 27)
            End If
        End If
        HolArr(8).HolidayDate = NextYrDate
        HolArr(8).HolidayName = "Thanksgiving Day"

        ' Christmas Day.

        NextYrDate = New Date(InYr, 12, 25)

        ' Christmas with the weekend shift; it sits at index 9 here but at index 8 in the trading
        ' list.
        If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
            NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
        End If
        If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
            NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
        End If

        If DateDiff(DateInterval.Day, InDate, NextYrDate) > 0 Then
            NextYrDate = New Date(PrevYr, 12, 25)
            If NextYrDate.DayOfWeek = DayOfWeek.Saturday Then
                NextYrDate = DateAdd(DateInterval.Day, -1, NextYrDate)
            End If

            If NextYrDate.DayOfWeek = DayOfWeek.Sunday Then
                NextYrDate = DateAdd(DateInterval.Day, 1, NextYrDate)
            End If
        End If

        HolArr(9).HolidayDate = NextYrDate
        HolArr(9).HolidayName = "Christmas Day"

        ' DetFedWorkDay scans indexes 0 to 9 of this array in order.
        Return HolArr

    End Function
End Class
