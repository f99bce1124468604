Imports System.Globalization
Imports Xunit

''' <summary>
''' Next run times and phrases for each schedule type. Schedules that started in the past are
''' checked against the clock: the next run is the first slot after now.
''' </summary>
Public Class rdSchedulerCalcRunTimeTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts under the invariant culture,
    ''' which gives the month-first dates and 12-hour times that the phrase assertions expect, such
    ''' as "At 1:30 PM on 03/04/2020".
    ''' </summary>
    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    ''' <summary>
    ''' Checks a schedule that began in the past against the clock: the next run must fall between
    ''' the moment before the call and one period after it, and on a whole minute. It returns that
    ''' run so the caller can test its day, hour or month.
    ''' </summary>
    Private Shared Function NextRun(ByVal sScheduleXml As String, ByVal tsPeriod As TimeSpan) As Date
        Dim dtBefore As Date = Now
        ' Nothing stands for no last run; in AnEndedScheduleKeepsTheLastRun the same argument
        ' carries the last run's time.
        Dim dtNext As Date = rdSchedulerCalcRunTime.sCalculatetimeNextRun(sScheduleXml, Nothing)
        Assert.InRange(dtNext, dtBefore, Now.Add(tsPeriod))
        Assert.Equal(0, dtNext.Second)
        Return dtNext
    End Function

    <Fact>
    Public Sub OnceKeepsItsTimeEvenWhenPast()
        Dim sXml As String = "<Schedule Type=""Once"" StartDate=""2020-03-04"" FirstRunTime=""13:30""/>"
        ' A Once schedule in the past does not move forward: the result is its own start date and
        ' time, not a slot after now.
        Assert.Equal(New Date(2020, 3, 4, 13, 30, 0), rdSchedulerCalcRunTime.sCalculatetimeNextRun(sXml, Nothing))
        Assert.Equal("At 1:30 PM on 03/04/2020", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))
    End Sub

    <Fact>
    Public Sub MinutesAndHourlyStepFromTheFirstRun()
        Dim sXml As String = "<Schedule Type=""Minutes"" StartDate=""2020-01-01"" FirstRunTime=""00:05"" RunEveryXMinutes=""15""/>"
        ' Every 15 minutes from 00:05 gives :05, :20, :35 and :50, and each of these leaves 5 when
        ' divided by 15.
        Assert.Equal(5, NextRun(sXml, TimeSpan.FromMinutes(15)).Minute Mod 15)
        Assert.Equal("At 12:05 AM every 15 minutes", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))

        sXml = "<Schedule Type=""Hourly"" StartDate=""2020-01-01"" FirstRunTime=""01:00"" RunEveryXHours=""2""/>"
        Dim dtNext As Date = NextRun(sXml, TimeSpan.FromHours(2))
        ' Every 2 hours from 01:00 gives 1, 3, 5 and so on, so the hour is always odd and the
        ' minute 0.
        Assert.Equal(1, dtNext.Hour Mod 2)
        Assert.Equal(0, dtNext.Minute)
        Assert.Equal("At 1:00 AM every 2 hours", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))
    End Sub

    <Fact>
    Public Sub DailyRunsEveryXDaysFromTheStart()
        Dim sXml As String = "<Schedule Type=""Daily"" StartDate=""2020-01-01"" FirstRunTime=""06:00"" RunEveryXDays=""3""/>"
        Dim dtNext As Date = NextRun(sXml, TimeSpan.FromDays(3))
        ' Counting from the start, every third day is day 0, 3, 6 and so on, so the number of days
        ' since 2020-01-01 divides by 3.
        Assert.Equal(0, (dtNext.Date - New Date(2020, 1, 1)).Days Mod 3)
        Assert.Equal(New TimeSpan(6, 0, 0), dtNext.TimeOfDay)
        Assert.Equal("At 6:00 AM every 3 days", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))

        sXml = "<Schedule Type=""Daily"" StartDate=""2030-01-01"" FirstRunTime=""06:00"" RunEveryXDays=""1"" RunEveryXMinutes=""30"" RunForXMinutes=""120""/>"
        ' A start in the future makes the first run the next run, so an exact date can be
        ' asserted. The repeat attributes change only the phrase.
        Assert.Equal(New Date(2030, 1, 1, 6, 0, 0), rdSchedulerCalcRunTime.sCalculatetimeNextRun(sXml, Nothing))
        Assert.Equal("At 6:00 AM every day, starting 01/01/2030 repeat every 30 minutes for 120 minutes", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))

        ' A culture that puts the day first still sees the start date as a date.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        ' Under en-GB the date would be written 25/01/2030. The day 25 cannot be read as a month,
        ' so any swap of day and month would fail here.
        Assert.Equal("At 6:00 AM every day, starting 01/25/2030", rdSchedulerCalcRunTime.GetSchedulePhrase("<Schedule Type=""Daily"" StartDate=""2030-01-25"" FirstRunTime=""06:00""/>"))
    End Sub

    <Fact>
    Public Sub WeeklyRunsOnTheChosenDays()
        Dim sXml As String = "<Schedule Type=""Weekly"" StartDate=""2020-01-01"" FirstRunTime=""06:00"" DaysOfWeek=""42""/>"
        Dim dtNext As Date = NextRun(sXml, TimeSpan.FromDays(7))
        ' DaysOfWeek is a sum of weekday bits: 42 = 2 + 8 + 32, and the phrase below shows these
        ' bits as Mon, Wed and Fri.
        Assert.Contains(dtNext.DayOfWeek, {DayOfWeek.Monday, DayOfWeek.Wednesday, DayOfWeek.Friday})
        Assert.Equal(New TimeSpan(6, 0, 0), dtNext.TimeOfDay)
        Assert.Equal("At 6:00 AM every Mon, Wed, Fri of every week", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))

        ' Every 2 weeks on Tuesdays from a Thursday: the first week has no Tuesday left, so the
        ' next is the Tuesday two weeks on.
        sXml = "<Schedule Type=""Weekly"" StartDate=""2030-01-03"" FirstRunTime=""06:00"" DaysOfWeek=""4"" RunEveryXWeeks=""2""/>"
        ' DaysOfWeek 4 is Tuesday, as the phrase shows. A step of one week would give Tuesday
        ' 2030-01-08, so the asserted 01-15 proves that the two-week step is kept.
        Assert.Equal(New Date(2030, 1, 15, 6, 0, 0), rdSchedulerCalcRunTime.sCalculatetimeNextRun(sXml, Nothing))
        Assert.Equal("At 6:00 AM every Tue of every 2 weeks, starting 01/03/2030", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))

        ' Without DaysOfWeek the task runs on today's weekday.
        sXml = "<Schedule Type=""Weekly"" StartDate=""2020-01-01"" FirstRunTime=""06:00""/>"
        ' The 7-day window is enough because the schedule repeats every week.
        Assert.Equal(Today.DayOfWeek, NextRun(sXml, TimeSpan.FromDays(7)).DayOfWeek)
    End Sub

    <Fact>
    Public Sub MonthlyRunsOnTheDayOfTheChosenMonths()
        Dim sXml As String = "<Schedule Type=""Monthly"" StartDate=""2020-01-01"" FirstRunTime=""06:00"" DayOfMonth=""15"" Months=""65""/>"
        ' Months 65 = 1 + 64 selects Jan and Jul. The longest gap, from Jul 15 to Jan 15, is
        ' 16+31+30+31+30+31+15 = 184 days, hence the window.
        Dim dtNext As Date = NextRun(sXml, TimeSpan.FromDays(184))
        Assert.Equal(15, dtNext.Day)
        Assert.Contains(dtNext.Month, {1, 7})
        Assert.Equal("At 6:00 AM on day 15 of every Jan, Jul", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))

        sXml = "<Schedule Type=""Monthly"" StartDate=""2020-01-10"" FirstRunTime=""06:00"" DayOfMonth=""10"" RunEveryXMonths=""3""/>"
        dtNext = NextRun(sXml, TimeSpan.FromDays(92))
        Assert.Equal(10, dtNext.Day)
        ' Every 3 months from January gives Jan, Apr, Jul and Oct, months whose number less one
        ' divides by 3. The longest of these gaps, Jul 10 to Oct 10, is 92 days.
        Assert.Equal(0, (dtNext.Month - 1) Mod 3)

        ' Day 31 falls on the last day of a shorter month, chosen by Months or reached by
        ' RunEveryXMonths from a shorter first month.
        sXml = "<Schedule Type=""Monthly"" StartDate=""2020-01-01"" FirstRunTime=""06:00"" DayOfMonth=""31"" Months=""8""/>"
        ' Months 8 selects April alone. The first call gives the year of the next run within 366
        ' days, and the second call must land on Apr 30 of that year, because April has no day 31.
        Assert.Equal(New Date(NextRun(sXml, TimeSpan.FromDays(366)).Year, 4, 30, 6, 0, 0), rdSchedulerCalcRunTime.sCalculatetimeNextRun(sXml, Nothing))
        sXml = "<Schedule Type=""Monthly"" StartDate=""2020-02-01"" FirstRunTime=""06:00"" DayOfMonth=""31"" RunEveryXMonths=""1""/>"
        dtNext = NextRun(sXml, TimeSpan.FromDays(31))
        ' From February 2020, which has 29 days, day 31 every month must fall on whatever last day
        ' the next month has, 29, 30 or 31.
        Assert.Equal(Date.DaysInMonth(dtNext.Year, dtNext.Month), dtNext.Day)
    End Sub

    <Fact>
    Public Sub MonthlyDayOfWeekRunsOnTheNthWeekday()
        ' Months 4095 sets all twelve month bits. MonthlyDayOfWeek 1 is Monday and
        ' MonthlyNthOccurrence 4 is the last one, as the phrase shows. Last Mondays of adjacent
        ' months can be up to 35 days apart, so the window is 36 days.
        Dim sXml As String = "<Schedule Type=""MonthlyDayOfWeek"" StartDate=""2020-01-01"" FirstRunTime=""06:00"" Months=""4095"" MonthlyDayOfWeek=""1"" MonthlyNthOccurrence=""4""/>"
        Dim dtNext As Date = NextRun(sXml, TimeSpan.FromDays(36))
        Assert.Equal(DayOfWeek.Monday, dtNext.DayOfWeek)
        ' A Monday is the last of its month only when the Monday a week later falls in the next
        ' month.
        Assert.NotEqual(dtNext.Month, dtNext.AddDays(7).Month)
        Assert.Equal("At 6:00 AM on the last Monday of every Jan, Feb, Mar, Apr, May, Jun, Jul, Aug, Sep, Oct, Nov, Dec", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))

        sXml = "<Schedule Type=""MonthlyDayOfWeek"" StartDate=""2030-01-01"" FirstRunTime=""06:00"" Months=""4"" MonthlyDayOfWeek=""5"" MonthlyNthOccurrence=""1""/>"
        ' Months 4 is March alone, and MonthlyNthOccurrence 1 is the second occurrence. Friday
        ' 2030-03-08 is the second Friday, one week after the first on 03-01.
        Assert.Equal(New Date(2030, 3, 8, 6, 0, 0), rdSchedulerCalcRunTime.sCalculatetimeNextRun(sXml, Nothing))
        Assert.Equal("At 6:00 AM on the second Friday of every Mar, starting 01/01/2030", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))

        ' MonthlyDayOfWeek 0 is Sunday.
        sXml = "<Schedule Type=""MonthlyDayOfWeek"" StartDate=""2020-01-01"" FirstRunTime=""06:00"" Months=""4095"" MonthlyDayOfWeek=""0"" MonthlyNthOccurrence=""0""/>"
        dtNext = NextRun(sXml, TimeSpan.FromDays(36))
        Assert.Equal(DayOfWeek.Sunday, dtNext.DayOfWeek)
        ' Occurrence 0 is the first, and the first of any weekday always falls on day 1 to 7.
        Assert.InRange(dtNext.Day, 1, 7)
    End Sub

    <Fact>
    Public Sub AnEndedScheduleKeepsTheLastRun()
        Dim sXml As String = "<Schedule Type=""Daily"" StartDate=""2020-01-01"" EndDate=""2020-02-01"" FirstRunTime=""06:00""/>"
        Dim dtLastRun As New Date(2020, 2, 1, 6, 0, 0)
        ' Once the end date has passed, the calculation hands back the last run it was given, not
        ' a later slot.
        Assert.Equal(dtLastRun, rdSchedulerCalcRunTime.sCalculatetimeNextRun(sXml, dtLastRun))
        Assert.Equal("At 6:00 AM every day, ending 02/01/2020", rdSchedulerCalcRunTime.GetSchedulePhrase(sXml))
    End Sub

    <Fact>
    Public Sub TheEarliestOfSeveralSchedulesWins()
        Dim domSchedules As New Xml.XmlDocument
        domSchedules.LoadXml("<Schedules><Schedule Type=""Once"" StartDate=""2031-01-01"" FirstRunTime=""06:00""/><Schedule Type=""Once"" StartDate=""2030-06-01"" FirstRunTime=""07:00""/></Schedules>")
        ' The earlier schedule is listed second, so the result must be the minimum over all
        ' schedules, not the first one read.
        Assert.Equal(New Date(2030, 6, 1, 7, 0, 0), rdSchedulerCalcRunTime.sCalculatetimeNextRun(domSchedules, Nothing))
    End Sub

End Class
