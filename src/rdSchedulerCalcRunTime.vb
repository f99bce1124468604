' Turns XML schedule definitions into a next run time and into an English description. The
' XmlDocument overload of sCalculatetimeNextRun collects every Schedule element, hands each one's
' outer XML to the string overload, and keeps the earliest result. The string overload and
' GetSchedulePhrase each wrap the fragment in an rdSchedule root, read attributes from its first
' child, and branch on the Type attribute. Both read times by position as HH:mm. Nothing is stored
' between calls: results are measured against the system clock, read afresh at many points, and
' the two enums serve as bit masks for weekdays and months.
Imports System
Imports System.Xml

Public Class rdSchedulerCalcRunTime

    ''' <summary>
    ''' Each weekday is the bit 2 raised to its System.DayOfWeek number, Sunday 0 giving 1 and
    ''' Saturday 6 giving 64, so a DaysOfWeek attribute is the sum of the chosen days; for example
    ''' 42 means Monday, Wednesday and Friday.
    ''' </summary>
    Public Enum DaysOfTheWeek As Short
        Sunday = 1
        Monday = 2
        Tuesday = 4
        Wednesday = 8
        Thursday = 16
        Friday = 32
        Saturday = 64
    End Enum

    ''' <summary>
    ''' Month n is bit 2^(n-1), January 1 through December 2048, matching the 2 ^ (MM - 1) tests in
    ''' the Monthly calculations; a Months value of 2053 selects January, March and December.
    ''' </summary>
    <Flags()> _
    Public Enum MonthsOfTheYear As Short
        January = 1
        February = 2
        March = 4
        April = 8
        May = 16
        June = 32
        July = 64
        August = 128
        September = 256
        October = 512
        November = 1024
        December = 2048
    End Enum


    ''' <summary>
    ''' Returns the earliest next run over all schedules in the document. The result starts as the
    ''' default Date (year 1), which the first schedule's time replaces; each later time replaces it
    ''' only when earlier. With no Schedule elements the year-1 default is returned.
    ''' </summary>
    Public Shared Function sCalculatetimeNextRun(ByVal xmlDefinition As XmlDocument, ByVal dtLastRun As Date) As Date

        ' The // path matches Schedule elements at any depth, in document order.
        Dim nlSchedules As XmlNodeList = xmlDefinition.SelectNodes("//Schedule")
        sCalculatetimeNextRun = Nothing

        If Not IsNothing(nlSchedules) Then

            For Each xElement As System.Xml.XmlElement In nlSchedules
                ' The String argument selects the string overload, which parses this element again
                ' as its own fragment.
                Dim dtNextRun As Date = sCalculatetimeNextRun(xElement.OuterXml, dtLastRun)
                ' A year of 1 marks the untouched default, so the first schedule's time is taken
                ' whatever its value.
                If IsNothing(sCalculatetimeNextRun) OrElse sCalculatetimeNextRun.Year = 1 Then
                    sCalculatetimeNextRun = dtNextRun
                ElseIf dtNextRun < sCalculatetimeNextRun Then
                    sCalculatetimeNextRun = dtNextRun
                End If
            Next

        End If

    End Function
    ''' <summary>
    ''' Builds text from one schedule fragment: the first run time, a clause chosen by Type, then
    ''' for repeating types optional starting, ending and repeat-window clauses. Example: Type
    ''' Weekly, FirstRunTime "09:00", DaysOfWeek 42, RunEveryXWeeks 2 gives "At 9:00 AM every Mon,
    ''' Wed, Fri of every 2 weeks".
    ''' </summary>
    Public Shared Function GetSchedulePhrase(ByVal sScheduleXml As String) As String

        Dim xmlDoc As New Xml.XmlDocument
        ' The root wrapper lets the fragment be parsed as a document; the schedule element must be
        ' the fragment's first node, since FirstChild is taken as the schedule element.
        xmlDoc.LoadXml("<rdSchedule>" & sScheduleXml & "</rdSchedule>")

        Dim xSchedule As Xml.XmlElement = xmlDoc.DocumentElement.FirstChild

        Dim sSchedulePhrase As String = ""
        Dim sFirstRunTime As String = xSchedule.GetAttribute("FirstRunTime")

        sSchedulePhrase &= "At " + sGetTimeStringAMPM(sFirstRunTime)
        Dim sType As String = xSchedule.GetAttribute("Type")

        Dim dtStartDate As Date = Now()
        Dim dtEndDate As Date = Date.MinValue
        ' StartDate falls back to now when missing or unparsable, because the failing implicit
        ' conversion throws into the empty Catch; EndDate is read first so that this failure
        ' cannot skip it, and TryParse leaves MinValue when EndDate is absent or invalid.
        Try
            DateTime.TryParse(xSchedule.GetAttribute("EndDate"), dtEndDate)
            dtStartDate = xSchedule.GetAttribute("StartDate")
        Catch
        End Try

        ' Each count below is 0 when its attribute is missing or not an integer. iValue is shared,
        ' but each IIf evaluates its TryParse argument first, so the value read is the one just
        ' parsed.
        Dim iValue As Integer = 0
        Dim iMinutes As Integer = IIf(Integer.TryParse(xSchedule.GetAttribute("RunEveryXMinutes"), iValue), iValue, 0)
        Dim iHours As Integer = IIf(Integer.TryParse(xSchedule.GetAttribute("RunEveryXHours"), iValue), iValue, 0)
        Dim iDaysOfWeek As Integer = IIf(Integer.TryParse(xSchedule.GetAttribute("DaysOfWeek"), iValue), iValue, 0)
        Dim iWeeks As Integer = IIf(Integer.TryParse(xSchedule.GetAttribute("RunEveryXWeeks"), iValue), iValue, 0)
        Dim iDays As Integer = IIf(Integer.TryParse(xSchedule.GetAttribute("RunEveryXDays"), iValue), iValue, 0)
        Dim iMonths As Integer = IIf(Integer.TryParse(xSchedule.GetAttribute("Months"), iValue), iValue, 0)

        ' The / in the format is the culture's date separator, so these strings follow the current
        ' culture's separator.
        Dim sFirstRunDate As String = dtStartDate.ToString("MM/dd/yyyy")
        Dim sEndDate As String = dtEndDate.ToString("MM/dd/yyyy")
        Select Case sType
            Case "Once"
                sSchedulePhrase &= " on " & sFirstRunDate
            Case "Minutes"
                ' Counts below 2, including the 0 used for a missing value, give the singular
                ' wording.
                sSchedulePhrase &= IIf(iMinutes < 2, " every minute", " every " & iMinutes.ToString & " minutes")
            Case "Hourly"
                sSchedulePhrase &= IIf(iHours < 2, " every hour", " every " & iHours.ToString & " hours")
            Case "Daily"
                sSchedulePhrase &= IIf(iDays < 2, " every day", " every " & iDays.ToString & " days")

            Case "Weekly"
                sSchedulePhrase &= " every "
                Dim sDaysOfWeek As String = ""
                If iDaysOfWeek > 0 Then

                    ' A mask below 128 uses only the seven weekday bits and is listed by
                    ' three-letter names in enum order, Sunday first; 128 or more is rendered as
                    ' "day", giving "every day of every week".
                    If iDaysOfWeek < 128 Then
                        For Each iWeekDay As Short In [Enum].GetValues(GetType(DaysOfTheWeek))
                            If (iDaysOfWeek And iWeekDay) = iWeekDay Then
                                ' The separator is added only before the second and later names.
                                sDaysOfWeek &= IIf(sDaysOfWeek.Length > 0, ", ", "") & [Enum].GetName(GetType(DaysOfTheWeek), iWeekDay).Substring(0, 3)
                            End If
                        Next
                    Else
                        sDaysOfWeek &= "day"
                    End If
                End If
                sSchedulePhrase &= sDaysOfWeek & " of every "
                sSchedulePhrase &= IIf(iWeeks < 2, "week", iWeeks.ToString & " weeks")

            Case "Monthly", "MonthlyDayOfWeek"
                sSchedulePhrase &= " on "

                If sType = "Monthly" Then
                    ' DayOfMonth is used as written, so 31 reads "day 31 of every " whatever the
                    ' month length; when it is not an integer no day clause is added.
                    If Integer.TryParse(xSchedule.GetAttribute("DayOfMonth"), iValue) Then
                        sSchedulePhrase &= "day " & iValue.ToString & " of every "
                    End If

                Else ' Day of the Week
                    ' MonthlyNthOccurrence is zero-based: 0 to 3 name the first to fourth
                    ' occurrence and 4 names the last; other integers leave "the " with no
                    ' ordinal. When it is not an integer the whole weekday clause is skipped.
                    If Integer.TryParse(xSchedule.GetAttribute("MonthlyNthOccurrence"), iValue) Then
                        sSchedulePhrase &= "the "
                        Select Case iValue
                            Case 0
                                sSchedulePhrase &= "first "
                            Case 1
                                sSchedulePhrase &= "second "
                            Case 2
                                sSchedulePhrase &= "third "
                            Case 3
                                sSchedulePhrase &= "fourth "
                            Case 4
                                sSchedulePhrase &= "last "

                        End Select

                        If Integer.TryParse(xSchedule.GetAttribute("MonthlyDayOfWeek"), iValue) Then
                            ' The number is read as a System.DayOfWeek value, 0 Sunday through 6
                            ' Saturday, so 3 appends "Wednesday".
                            sSchedulePhrase &= [Enum].GetName(GetType(DayOfWeek), iValue)
                        Else
                            sSchedulePhrase &= "day"
                        End If
                        sSchedulePhrase &= " of every "
                    End If
                End If

                ' Find Months
                Dim sMonthsOfYear As String = String.Empty
                ' An explicit Months mask takes precedence; RunEveryXMonths is consulted only when
                ' Months is 0, missing or not an integer. Example: Months 2053 gives "Jan, Mar,
                ' Dec"; 4096 or more gives "month".
                If iMonths > 0 Then

                    If iMonths < 4096 Then
                        For Each MonthOfYear As Short In [Enum].GetValues(GetType(MonthsOfTheYear))
                            If (iMonths And MonthOfYear) = MonthOfYear Then
                                sMonthsOfYear &= IIf(sMonthsOfYear.Length > 0, ", ", "") & [Enum].GetName(GetType(MonthsOfTheYear), MonthOfYear).Substring(0, 3)
                            End If
                        Next
                    Else
                        sMonthsOfYear &= "month"
                    End If
                ElseIf Integer.TryParse(xSchedule.GetAttribute("RunEveryXMonths"), iValue) Then
                    ' RunEveryXMonths of 1 or less reads "month", 3 reads "3 months".
                    sMonthsOfYear = IIf(iValue < 2, "month", iValue.ToString & " months")
                End If
                sSchedulePhrase &= sMonthsOfYear
        End Select

        If sType <> "Once" Then
            ' Only the date is compared, so a start date of today counts as past and adds no
            ' "starting" clause.
            If dtStartDate.Date > Now() Then
                sSchedulePhrase &= ", starting " & sFirstRunDate
            End If

            ' dtEndDate keeps MinValue when EndDate was missing or unparsable, so no ending clause
            ' is added then.
            If Not dtEndDate = Date.MinValue Then
                sSchedulePhrase &= ", ending " & sEndDate


                ' An end time is appended only for the sub-daily types and only alongside an end
                ' date; an empty EndTime adds nothing.
                If sType = "Minutes" OrElse sType = "Hourly" Then

                    If xSchedule.HasAttribute("EndTime") Then
                        If xSchedule.GetAttribute("EndTime").Length > 0 Then
                            sSchedulePhrase &= " " & sGetTimeStringAMPM(xSchedule.GetAttribute("EndTime").ToString)
                        End If
                    End If
                End If


            End If
            ' Repeat-window values are in minutes, hours multiplied by 60, and minutes take
            ' precedence over hours when both exist. Unlike the TryParse reads above, these
            ' implicit conversions throw on a non-integer value.
            Dim iRunEvery As Integer = 0
            Dim iRunFor As Integer = 0

            If xSchedule.HasAttribute("RunEveryXMinutes") Then
                iRunEvery = xSchedule.GetAttribute("RunEveryXMinutes")
            ElseIf xSchedule.HasAttribute("RunEveryXHours") Then
                iRunEvery = 60 * CInt(xSchedule.GetAttribute("RunEveryXHours"))
            End If

            If xSchedule.HasAttribute("RunForXMinutes") Then
                iRunFor = xSchedule.GetAttribute("RunForXMinutes")
            ElseIf xSchedule.HasAttribute("RunForXHours") Then
                iRunFor = 60 * CInt(xSchedule.GetAttribute("RunForXHours"))
            End If

            ' The clause appears only when both interval and window are positive, and it quotes
            ' the attribute text as written: RunEveryXMinutes 15 with RunForXHours 2 adds " repeat
            ' every 15 minutes for 2 hours".
            If iRunEvery > 0 And iRunFor > 0 Then
                If xSchedule.HasAttribute("RunEveryXMinutes") Then
                    sSchedulePhrase &= " repeat every " & xSchedule.GetAttribute("RunEveryXMinutes") & " minutes"
                ElseIf xSchedule.HasAttribute("RunEveryXHours") Then
                    sSchedulePhrase &= " repeat every " & xSchedule.GetAttribute("RunEveryXHours") & " hours"
                End If
                If xSchedule.HasAttribute("RunForXMinutes") Then
                    sSchedulePhrase &= " for " & xSchedule.GetAttribute("RunForXMinutes") & " minutes"
                ElseIf xSchedule.HasAttribute("RunForXHours") Then
                    sSchedulePhrase &= " for " & xSchedule.GetAttribute("RunForXHours") & " hours"
                End If
            End If

        End If

        Return sSchedulePhrase

    End Function
    ''' <summary>
    ''' Converts an HH:mm string to 12-hour text, reading the hour from characters 0-1 and the
    ''' minute from 3-4. Examples: "00:30" gives "12:30 AM", "12:00" gives "12:00 PM", "13:05" gives
    ''' "1:05 PM". Strings shorter than four characters, including an empty attribute, give an empty
    ''' string.
    ''' </summary>
    Private Shared Function sGetTimeStringAMPM(ByVal sTwentyFourHoursTimeString As String) As String
        If sTwentyFourHoursTimeString.Length < 4 Then Return ""
        Dim iHour As Integer = CInt(sTwentyFourHoursTimeString.Substring(0, 2))
        Dim iMinute As Integer = CInt(sTwentyFourHoursTimeString.Substring(3, 2))
        Dim sTime As String = ""
        ' Hour 0 is midnight and hour 12 is noon, both shown as 12; the hour is unpadded while the
        ' minute is padded to two digits.
        If iHour = 0 Then
            sTime = "12" & ":" & iMinute.ToString.PadLeft(2, "0"c) & " AM"

        ElseIf iHour < 12 Then
            sTime = iHour.ToString & ":" & iMinute.ToString.PadLeft(2, "0"c) & " AM"

        ElseIf iHour = 12 Then
            sTime = "12" & ":" & iMinute.ToString.PadLeft(2, "0"c) & " PM"

        Else
            sTime = (iHour - 12).ToString & ":" & iMinute.ToString.PadLeft(2, "0"c) & " PM"
        End If
        Return sTime
    End Function

    ''' <summary>
    ''' Returns the next run time for one schedule fragment. Type Once returns the first run date
    ''' and time as is. Other types start from dtLastRun and, unless the stop point has passed,
    ''' replace it with a time computed from the first run date and the current clock; a path that
    ''' leaves the value unset, or a result after the stop point, returns dtLastRun unchanged.
    ''' </summary>
    Public Shared Function sCalculatetimeNextRun(ByVal sScheduleXml As String, ByVal dtLastRun As Date) As Date

        ' Current date parts are defaults for the first run and stop points when attributes are
        ' missing; later comparisons call Now again rather than using these.
        Dim iNowYear As Integer = Now.Year
        Dim iNowMonth As Integer = Now.Month
        Dim iNowDay As Integer = Now.Day
        Dim iNowHour As Integer = Now.Hour
        Dim iNowMinute As Integer = Now.Minute

        Dim xmlDoc As New Xml.XmlDocument
        xmlDoc.LoadXml("<rdSchedule>" & sScheduleXml & "</rdSchedule>")

        Dim xSchedule As Xml.XmlElement = xmlDoc.DocumentElement.FirstChild

        Dim dtFirstRunDate As DateTime

        Dim sType As String = xSchedule.GetAttribute("Type")

        Dim iFRYear As Integer = iNowYear
        Dim iFRMonth As Integer = iNowMonth
        Dim iFRDay As Integer = iNowDay
        Dim iFRHour As Integer = iNowHour
        Dim iFRMinute As Integer = iNowMinute

        ' StartDate supplies only the date of the first run, and FirstRunTime, or else
        ' RunOnceAtTime, only the hour and minute; each missing part takes the current value.
        ' Example: no StartDate with FirstRunTime "08:30" gives 08:30 today.
        If xSchedule.HasAttribute("StartDate") Then
            Dim dtStartDate As DateTime = xSchedule.GetAttribute("StartDate")
            iFRYear = dtStartDate.Year
            iFRMonth = dtStartDate.Month
            iFRDay = dtStartDate.Day
        End If

        If xSchedule.HasAttribute("FirstRunTime") Then
            Dim sFirstRunTime As String = xSchedule.GetAttribute("FirstRunTime")
            ' The substrings convert implicitly to Integer, so the time must be HH:mm with a
            ' two-digit hour; "08:30" gives hour 8 and minute 30.
            iFRHour = sFirstRunTime.Substring(0, 2)
            iFRMinute = sFirstRunTime.Substring(3, 2)

        ElseIf xSchedule.HasAttribute("RunOnceAtTime") Then
            Dim sFirstRunTime As String = xSchedule.GetAttribute("RunOnceAtTime")
            iFRHour = sFirstRunTime.Substring(0, 2)
            iFRMinute = sFirstRunTime.Substring(3, 2)
        End If

        dtFirstRunDate = New DateTime(iFRYear, iFRMonth, iFRDay, iFRHour, iFRMinute, 0)

        ' End Date
        Dim bEndDate As Boolean = False
        ' Any of EndDate, LastRunTime or EndTime turns on the stop point; parts not given take the
        ' current date or time, so LastRunTime alone stops the schedule today at that time.
        Dim iStopYear As Integer = iNowYear
        Dim iStopMonth As Integer = iNowMonth
        Dim iStopDay As Integer = iNowDay
        Dim iStopHour As Integer = iNowHour
        Dim iStopMinute As Integer = iNowMinute

        Dim dtStopDate As DateTime

        If xSchedule.HasAttribute("EndDate") Then
            bEndDate = True
            Dim dtEndDate As DateTime = xSchedule.GetAttribute("EndDate")
            iStopYear = dtEndDate.Year
            iStopMonth = dtEndDate.Month
            iStopDay = dtEndDate.Day
        End If

        If xSchedule.HasAttribute("LastRunTime") Then
            bEndDate = True
            Dim sStopTime As String = xSchedule.GetAttribute("LastRunTime")
            iStopHour = sStopTime.Substring(0, 2)
            iStopMinute = sStopTime.Substring(3, 2)
        End If

        ' EndTime is read after LastRunTime and so wins when both exist. Without EndTime, Daily,
        ' Weekly and Monthly stop at 23:59 on the end day, overriding any LastRunTime, so that
        ' day's run still counts; other types keep LastRunTime or else the current hour and
        ' minute.
        If xSchedule.HasAttribute("EndTime") Then
            bEndDate = True
            Dim sStopTime As String = xSchedule.GetAttribute("EndTime")
            iStopHour = sStopTime.Substring(0, 2)
            iStopMinute = sStopTime.Substring(3, 2)

        Else
            If bEndDate Then

                Select Case sType
                    Case "Daily", "Weekly", "Monthly"
                        iStopHour = 23
                        iStopMinute = 59
                End Select
            End If
        End If

        If bEndDate Then
            ' dtStopDate is only meaningful when bEndDate is set; otherwise it stays the default
            ' Date.
            dtStopDate = New DateTime(iStopYear, iStopMonth, iStopDay, iStopHour, iStopMinute, 0)
        End If


        Dim dtNextRunTime As Date

        Dim dtLastRunTime As Date = dtLastRun


        ' A Once schedule returns its first run moment even when that moment has passed, and no
        ' stop point is applied.
        If sType = "Once" Then
            dtLastRunTime = dtFirstRunDate
        Else

            Dim iMonth As Integer = 0
            Dim iWeek As Integer = 0
            Dim iDay As Integer = 0
            Dim iRunEvery As Integer = 0
            Dim iRunFor As Integer = 0

            ' Starting from dtLastRun means a branch that assigns nothing, an unknown Type, or a
            ' future first run that is not before the stop point all return the last run time.
            dtNextRunTime = dtLastRun
            ' iRunEvery holds the repeat interval and iRunFor the repeat window length, both in
            ' minutes; hours are multiplied by 60. Example: RunEveryXHours 2 gives iRunEvery 120.
            If xSchedule.HasAttribute("RunEveryXMinutes") Then
                iRunEvery = xSchedule.GetAttribute("RunEveryXMinutes")

            ElseIf xSchedule.HasAttribute("RunEveryXHours") Then
                iRunEvery = 60 * CInt(xSchedule.GetAttribute("RunEveryXHours"))

            End If

            If xSchedule.HasAttribute("RunForXMinutes") Then
                iRunFor = xSchedule.GetAttribute("RunForXMinutes")

            ElseIf xSchedule.HasAttribute("RunForXHours") Then
                iRunFor = 60 * CInt(xSchedule.GetAttribute("RunForXHours"))

            End If

            ' Once the stop point is at or before now nothing is recalculated and dtLastRun comes
            ' back.
            If bEndDate And dtStopDate <= Now Then
                ' we are done, don't recalculate

            Else

                Select Case sType

                    Case "Minutes", "Hourly" ' interval must >= 0

                        ' A zero interval becomes 1 minute. Hourly arrives here already in minutes
                        ' through RunEveryXHours times 60.
                        If iRunEvery = 0 Then iRunEvery = 1
                        If dtFirstRunDate > Now() Then
                            If bEndDate Then
                                If dtFirstRunDate < dtStopDate Then
                                    dtNextRunTime = dtFirstRunDate
                                End If
                            Else
                                dtNextRunTime = dtFirstRunDate
                            End If
                        Else
                            ' Past first run: whole intervals elapsed are counted and added, then
                            ' the loop steps to the first slot at or after now. Example: first run
                            ' 08:00, interval 90, now 10:40 gives 160 minutes, one whole interval,
                            ' 09:30, then 11:00.
                            Dim iHourPeriods As Integer = DateDiff(DateInterval.Minute, dtFirstRunDate, Now())
                            iHourPeriods = Math.Floor(iHourPeriods / iRunEvery)
                            dtNextRunTime = dtFirstRunDate.AddMinutes(iHourPeriods * iRunEvery)
                            If dtNextRunTime <= Now() Then
                                ' A slot exactly equal to now ends the loop and is returned.
                                Do While dtNextRunTime < Now
                                    dtNextRunTime = dtNextRunTime.AddMinutes(iRunEvery)
                                Loop
                            End If
                        End If

                    Case "Daily" ' interval must >= 0

                        If xSchedule.HasAttribute("RunEveryXDays") Then
                            iDay = xSchedule.GetAttribute("RunEveryXDays")
                        End If

                        If iDay = 0 Then iDay = 1

                        If dtFirstRunDate > Now() Then
                            If bEndDate Then
                                If dtFirstRunDate < dtStopDate Then
                                    dtNextRunTime = dtFirstRunDate
                                End If

                            Else
                                dtNextRunTime = dtFirstRunDate
                            End If
                        Else
                            ' DateDiff counts calendar-day boundaries, ignoring time of day.
                            ' Example: first run Monday 09:00, every 2 days, now Thursday 08:00
                            ' gives 3 days, one whole period, Wednesday 09:00, which is past, so 2
                            ' more days give Friday 09:00.
                            Dim iDayPeriods As Integer = DateDiff(DateInterval.Day, dtFirstRunDate, Now())
                            iDayPeriods = Math.Floor(iDayPeriods / iDay)
                            dtNextRunTime = dtFirstRunDate.AddDays(iDayPeriods * iDay)
                            If dtNextRunTime <= Now() Then
                                ' With a repeat window the day's runs fall in [start, start +
                                ' iRunFor), every iRunEvery minutes. Example: start 06:00, every 30
                                ' for 120, now 07:10 steps to 07:30; at 08:10 the window has
                                ' closed and the next scheduled day is used.
                                If iRunEvery > 0 And iRunFor > 0 Then
                                    Dim dEndMinute As DateTime = dtNextRunTime.AddMinutes(iRunFor)
                                    If dEndMinute > Now() Then
                                        Dim dStartMinute As DateTime = dtNextRunTime
                                        Do While dtNextRunTime < Now
                                            dtNextRunTime = dtNextRunTime.AddMinutes(iRunEvery)
                                        Loop

                                        ' A step that reaches or passes the window end goes to the
                                        ' first slot of the next scheduled day instead.
                                        If dtNextRunTime >= dEndMinute Then
                                            dtNextRunTime = dStartMinute
                                            dtNextRunTime = dtNextRunTime.AddDays(iDay)
                                        End If

                                        ' The result is also capped at the next scheduled day's
                                        ' first slot, which bounds it when the window spans more
                                        ' than iDay days.
                                        Dim dEndDay As DateTime = dStartMinute.AddDays(iDay)
                                        If dtNextRunTime > dEndDay Then dtNextRunTime = dEndDay
                                    Else
                                        ' The window has already closed for this day, so the next
                                        ' scheduled day's start is used.
                                        dtNextRunTime = dtNextRunTime.AddDays(iDay)
                                    End If

                                Else
                                    ' One run per scheduled day; because the floor left the time
                                    ' less than one period behind now's day, a single added period
                                    ' lands on a later day.
                                    dtNextRunTime = dtNextRunTime.AddDays(iDay)
                                End If
                            End If
                        End If
                    ' Weeks begin on Sunday: every day-by-day walk below jumps iWeek - 1 further
                    ' weeks on arriving at a Sunday, so weeks outside the period are skipped.
                    Case "Weekly" ' Week interval must >= 0 and Days of Week containing day of week must exist.

                        If xSchedule.HasAttribute("RunEveryXWeeks") Then
                            iWeek = xSchedule.GetAttribute("RunEveryXWeeks")
                        End If

                        If iWeek = 0 Then iWeek = 1

                        Dim iDayOfWeek As Integer = 0
                        If xSchedule.HasAttribute("DaysOfWeek") Then
                            iDayOfWeek = xSchedule.GetAttribute("DaysOfWeek")
                        ElseIf xSchedule.HasAttribute("DayOfWeek") Then
                            iDayOfWeek = xSchedule.GetAttribute("DayOfWeek")
                        End If
                        ' With no weekday mask, today's weekday bit is used, e.g. 4 on a Tuesday.
                        If iDayOfWeek = 0 Then iDayOfWeek = 2 ^ Today.DayOfWeek


                        ' Future first run: walk forward from it to the first allowed day.
                        ' Example: every 2 weeks on Mondays (mask 2) from a Tuesday reaches Sunday
                        ' after 5 days, jumps 7 more, and lands on the Monday 13 days after the
                        ' start.
                        If dtFirstRunDate > Now() Then

                            dtNextRunTime = dtFirstRunDate
                            Do Until ((Math.Pow(2, dtNextRunTime.DayOfWeek) And iDayOfWeek) = Math.Pow(2, dtNextRunTime.DayOfWeek))
                                dtNextRunTime = dtNextRunTime.AddDays(1)
                                If dtNextRunTime.DayOfWeek = DayOfWeek.Sunday Then
                                    dtNextRunTime = dtNextRunTime.AddDays(iWeek * 7 - 7)
                                End If
                            Loop

                        Else
                            ' determine the start day for this week

                            Dim dtFirstRunDateWeek As Date = dtFirstRunDate.Date
                            ' The first run date and today are each moved back to the Sunday that
                            ' starts their week, so their distance is a whole multiple of 7 days.
                            Do Until dtFirstRunDateWeek.DayOfWeek = DayOfWeek.Sunday
                                dtFirstRunDateWeek = dtFirstRunDateWeek.AddDays(-1)
                            Loop

                            Dim dtCurrentWeek As Date = Now().Date
                            Do Until dtCurrentWeek.DayOfWeek = DayOfWeek.Sunday
                                dtCurrentWeek = dtCurrentWeek.AddDays(-1)
                            Loop

                            ' The day distance is divided into whole periods of iWeek weeks; when
                            ' that count is at least iWeek the anchor Sunday moves forward by that
                            ' many periods. Example: iWeek 2 and Sundays 35 days apart give 2
                            ' periods, so the anchor moves 28 days, to one week before the current
                            ' week.
                            Dim iWeeksDiff As Integer = DateDiff(DateInterval.Day, dtFirstRunDateWeek.Date, dtCurrentWeek.Date)
                            iWeeksDiff = Math.Floor(iWeeksDiff \ (iWeek * 7))
                            If iWeeksDiff >= iWeek Then dtFirstRunDateWeek = dtFirstRunDateWeek.AddDays(iWeeksDiff * iWeek * 7)

                            If iRunEvery > 0 And iRunFor > 0 Then

                                ' determine if im within the period

                                dtNextRunTime = New DateTime(dtFirstRunDateWeek.Year, dtFirstRunDateWeek.Month, dtFirstRunDateWeek.Day, iFRHour, iFRMinute, 0)
                                ' First allowed day on or after the anchor Sunday, at the first
                                ' run's hour and minute.
                                Do Until ((Math.Pow(2, dtNextRunTime.DayOfWeek) And iDayOfWeek) = Math.Pow(2, dtNextRunTime.DayOfWeek))

                                    dtNextRunTime = dtNextRunTime.AddDays(1)
                                    If dtNextRunTime.DayOfWeek = DayOfWeek.Sunday Then
                                        dtNextRunTime = dtNextRunTime.AddDays(iWeek * 7 - 7)
                                    End If
                                Loop

                                ' Each pass finds dtNxt, the next allowed day with skipped weeks
                                ' honoured, then either steps through the current window by iRunEvery
                                ' or jumps to dtNxt, until the slot is after now.
                                Do While dtNextRunTime <= Now
                                    ' this datetime is before now 
                                    Dim dtNxt As DateTime = dtNextRunTime.AddDays(1)
                                    ' dtNxt is the following allowed day's start, the fallback
                                    ' once this day's window is used up.
                                    If dtNxt.DayOfWeek = DayOfWeek.Sunday Then
                                        dtNxt = dtNxt.AddDays(iWeek * 7 - 7)
                                    End If
                                    Do Until ((Math.Pow(2, dtNxt.DayOfWeek) And iDayOfWeek) = Math.Pow(2, dtNxt.DayOfWeek))
                                        dtNxt = dtNxt.AddDays(1)
                                        If dtNxt.DayOfWeek = DayOfWeek.Sunday Then
                                            dtNxt = dtNxt.AddDays(iWeek * 7 - 7)
                                        End If
                                    Loop

                                    ' The window runs iRunFor minutes from this slot; while it is
                                    ' open the time steps by iRunEvery to the first slot at or
                                    ' after now, falling back to dtNxt when that slot reaches the
                                    ' window end or passes dtNxt.
                                    Dim dtStopOn As DateTime = dtNextRunTime.AddMinutes(iRunFor)
                                    If dtStopOn > Now() Then
                                        ' find next time within the timespan
                                        Do While dtNextRunTime < Now
                                            dtNextRunTime = dtNextRunTime.AddMinutes(iRunEvery)
                                        Loop

                                        If dtNextRunTime >= dtStopOn Then dtNextRunTime = dtNxt

                                        If dtNextRunTime > dtNxt Then dtNextRunTime = dtNxt
                                    Else
                                        dtNextRunTime = dtNxt
                                    End If

                                Loop

                            Else

                                ' Determine next run day for this week
                                If dtFirstRunDateWeek < dtCurrentWeek Then dtFirstRunDateWeek = dtFirstRunDateWeek.AddDays(iWeek * 7)
                                ' An anchor week earlier than the current week was moved one
                                ' period forward before this first allowed day is found.
                                dtNextRunTime = New DateTime(dtFirstRunDateWeek.Year, dtFirstRunDateWeek.Month, dtFirstRunDateWeek.Day, iFRHour, iFRMinute, 0)
                                Do Until ((Math.Pow(2, dtNextRunTime.DayOfWeek) And iDayOfWeek) = Math.Pow(2, dtNextRunTime.DayOfWeek))
                                    dtNextRunTime = dtNextRunTime.AddDays(1)
                                    If dtNextRunTime.DayOfWeek = DayOfWeek.Sunday Then
                                        dtNextRunTime = dtNextRunTime.AddDays(iWeek * 7 - 7)
                                    End If
                                Loop
                                ' Without a window, allowed days are walked one at a time with the
                                ' same Sunday jump until the run time is after now; a time equal
                                ' to now is also passed over.
                                Do While dtNextRunTime <= Now
                                    ' this datetime is before now 
                                    dtNextRunTime = dtNextRunTime.AddDays(1)
                                    If dtNextRunTime.DayOfWeek = DayOfWeek.Sunday Then
                                        dtNextRunTime = dtNextRunTime.AddDays(iWeek * 7 - 7)
                                    End If
                                    Do Until ((Math.Pow(2, dtNextRunTime.DayOfWeek) And iDayOfWeek) = Math.Pow(2, dtNextRunTime.DayOfWeek))
                                        dtNextRunTime = dtNextRunTime.AddDays(1)
                                        If dtNextRunTime.DayOfWeek = DayOfWeek.Sunday Then
                                            dtNextRunTime = dtNextRunTime.AddDays(iWeek * 7 - 7)
                                        End If
                                    Loop

                                Loop


                            End If


                        End If
                    ' Year and month come from the first run; DayOfMonth, else the start day,
                    ' gives the day, clamped below to each month's length.
                    Case "Monthly" ' must have RunEveryXMonths or Months

                        Dim YY As Integer = iFRYear
                        Dim MM As Integer = iFRMonth
                        Dim HH As Integer = iFRHour
                        Dim NN As Integer = iFRMinute

                        Dim DD As Integer
                        If xSchedule.HasAttribute("DayOfMonth") Then
                            DD = xSchedule.GetAttribute("DayOfMonth")
                        Else
                            DD = iFRDay
                        End If


                        ' RunEveryXMonths takes precedence over Months when both are present.
                        If xSchedule.HasAttribute("RunEveryXMonths") Then
                            iMonth = xSchedule.GetAttribute("RunEveryXMonths")
                            ' Example: DD 31 in a 30-day month gives day 30.
                            dtNextRunTime = New DateTime(YY, MM, Math.Min(DD, Date.DaysInMonth(YY, MM)), HH, NN, 0)
                            If dtNextRunTime <= Now() Then

                                ' DateDiff counts calendar-month boundaries; flooring to whole
                                ' periods leaves the result in a month no later than the current
                                ' one, so one more period below is enough to pass now. Example:
                                ' every 3 months with 7 months elapsed gives 2 periods, 6 months
                                ' added.
                                Dim iMonthsDiff As Integer = DateDiff(DateInterval.Month, dtNextRunTime.Date, Now.Date)
                                iMonthsDiff = Math.Floor(iMonthsDiff / iMonth)
                                ' AddMonths keeps the day where the month has it and otherwise
                                ' clamps to the month's last day, so day 31 becomes 30 in April.
                                ' A day clamped in a shorter month is set back to DD, as far as
                                ' the new month has it.
                                dtNextRunTime = dtNextRunTime.AddMonths(iMonthsDiff * iMonth)
                                dtNextRunTime = dtNextRunTime.AddDays(Math.Min(DD, Date.DaysInMonth(dtNextRunTime.Year, dtNextRunTime.Month)) - dtNextRunTime.Day)

                                If dtNextRunTime <= Now() Then
                                    ' dtNxt is one period later with the day restored toward DD,
                                    ' the fallback when the repeat window is absent or used up.
                                    Dim dtNxt As DateTime = dtNextRunTime.AddMonths(iMonth)
                                    dtNxt = dtNxt.AddDays(Math.Min(DD, Date.DaysInMonth(dtNxt.Year, dtNxt.Month)) - dtNxt.Day)

                                    If iRunEvery > 0 And iRunFor > 0 Then

                                        ' Window handling matches Daily and Weekly: step by
                                        ' iRunEvery within iRunFor minutes of this month's slot,
                                        ' falling back to dtNxt.
                                        Dim dtEndOn As DateTime = dtNextRunTime.AddMinutes(iRunFor)
                                        If dtEndOn > Now() Then
                                            Do While dtNextRunTime < Now
                                                dtNextRunTime = dtNextRunTime.AddMinutes(iRunEvery)
                                            Loop

                                            If dtNextRunTime >= dtEndOn Then dtNextRunTime = dtNxt

                                            If dtNextRunTime > dtNxt Then dtNextRunTime = dtNxt
                                        Else
                                            dtNextRunTime = dtNxt
                                        End If
                                    Else
                                        dtNextRunTime = dtNxt
                                    End If
                                End If


                            End If

                        ElseIf xSchedule.HasAttribute("Months") Then
                            ' When the first run is not in the future the search starts at the
                            ' current month; the loop then moves to the first month whose bit is
                            ' set. Example: mask 2053 searched from May stops at December.
                            Dim iMonths As Integer = xSchedule.GetAttribute("Months")
                            If dtFirstRunDate <= Now() Then
                                YY = iNowYear : MM = iNowMonth
                            End If

                            Do Until ((2 ^ (MM - 1)) And iMonths) = 2 ^ (MM - 1)
                                MM += 1
                                If MM > 12 Then MM = 1 : YY += 1
                            Loop

                            ' A DD past the last day of month MM gives that last day, for example
                            ' 30 for 31 with April.
                            dtNextRunTime = New DateTime(YY, MM, Math.Min(DD, Date.DaysInMonth(YY, MM)), HH, NN, 0)

                            ' A slot already past moves to the next masked month after MM,
                            ' wrapping to January of the next year; the window logic then measures
                            ' from this month's slot and falls back to dtNext.
                            If dtNextRunTime < Now() Then
                                ' get next available month
                                MM += 1
                                If MM > 12 Then
                                    MM = 1
                                    YY += 1
                                End If
                                Do Until ((2 ^ (MM - 1)) And iMonths) = 2 ^ (MM - 1)
                                    MM += 1
                                    If MM > 12 Then MM = 1 : YY += 1
                                Loop

                                Dim dtNext As DateTime = New DateTime(YY, MM, Math.Min(DD, Date.DaysInMonth(YY, MM)), HH, NN, 0)
                                If iRunEvery > 0 And iRunFor > 0 Then
                                    Dim dtEndOn As DateTime = dtNextRunTime.AddMinutes(iRunFor)
                                    If dtEndOn > Now() Then
                                        Do While dtNextRunTime < Now
                                            dtNextRunTime = dtNextRunTime.AddMinutes(iRunEvery)
                                        Loop
                                        If dtNextRunTime >= dtEndOn Then dtNextRunTime = dtNext

                                        If dtNextRunTime > dtNext Then dtNextRunTime = dtNext
                                    Else
                                        dtNextRunTime = dtNext
                                    End If
                                Else
                                    dtNextRunTime = dtNext
                                End If
                            End If
                        End If


                    Case "MonthlyDayOfWeek" ' must have RunEveryXMonths or Months
                        If xSchedule.HasAttribute("RunEveryXMonths") Then
                            iMonth = xSchedule.GetAttribute("RunEveryXMonths")
                        ElseIf xSchedule.HasAttribute("Months") Then
                            ' Weekday is a System.DayOfWeek number, 0 Sunday to 6 Saturday,
                            ' defaulting to today's; the stored occurrence is zero-based, so
                            ' adding 1 gives 1 to 4 for first to fourth and 5 for last, with first
                            ' as the default.
                            Dim iMonths As Integer = xSchedule.GetAttribute("Months")

                            Dim iDayoftheWeek As Integer = 0
                            Dim iNthOccurrence As Integer = 1
                            If xSchedule.HasAttribute("MonthlyDayOfWeek") Then
                                iDayoftheWeek = xSchedule.GetAttribute("MonthlyDayOfWeek")
                            End If

                            If Not xSchedule.HasAttribute("MonthlyDayOfWeek") Then iDayoftheWeek = Today.DayOfWeek

                            If xSchedule.HasAttribute("MonthlyNthOccurrence") Then
                                iNthOccurrence = CInt(xSchedule.GetAttribute("MonthlyNthOccurrence")) + 1
                            End If

                            Dim YY As Integer = iNowYear
                            Dim MM As Integer = iNowMonth
                            Dim DD As Integer = 1
                            Dim HH As Integer = iFRHour
                            Dim NN As Integer = iFRMinute

                            ' The search month is the first run's month when that is in the
                            ' future, else the last run's month if the last run is later than the
                            ' first run, else the current month.
                            If dtFirstRunDate > Now() Then
                                YY = iFRYear : MM = iFRMonth
                            Else
                                If dtLastRun > dtFirstRunDate Then
                                    YY = dtLastRun.Year : MM = dtLastRun.Month
                                End If
                            End If

                            Do Until ((2 ^ (MM - 1)) And iMonths) = 2 ^ (MM - 1)
                                MM += 1
                                If MM > 12 Then MM = 1 : YY += 1
                            Loop

                            ' For the last occurrence, step back from the first day of the
                            ' following month to the wanted weekday.
                            If iNthOccurrence = 5 Then
                                ' get the last iDayoftheWeek of the month
                                MM += 1
                                If MM > 12 Then MM = 1 : YY += 1
                                dtNextRunTime = New DateTime(YY, MM, DD, HH, NN, 0)
                                dtNextRunTime = dtNextRunTime.AddDays(-1)
                                Do Until iDayoftheWeek = dtNextRunTime.DayOfWeek
                                    dtNextRunTime = dtNextRunTime.AddDays(-1)
                                Loop
                            Else
                                ' get the first iDayoftheWeek of the month
                                dtNextRunTime = New DateTime(YY, MM, DD, HH, NN, 0)
                                ' Otherwise find the month's first such weekday, at most day 7,
                                ' and add whole weeks; the fourth occurrence is then at most day
                                ' 28, so it stays in the month. Example: the third Wednesday is
                                ' the first Wednesday plus 14 days.
                                Do Until iDayoftheWeek = dtNextRunTime.DayOfWeek
                                    dtNextRunTime = dtNextRunTime.AddDays(1)
                                Loop
                                If iNthOccurrence > 1 Then
                                    dtNextRunTime = dtNextRunTime.AddDays(7 * (iNthOccurrence - 1))
                                End If
                            End If
                            ' Year and month are read back from the computed date because MM was
                            ' already moved on for the last-occurrence case; the next masked month
                            ' after it is then searched and its occurrence built the same way as
                            ' dtNext.
                            If dtNextRunTime < Now() Then
                                ' get next available month
                                YY = dtNextRunTime.Year : MM = dtNextRunTime.Month
                                DD = 1 : MM += 1
                                If MM > 12 Then MM = 1 : YY += 1
                                Do Until ((2 ^ (MM - 1)) And iMonths) = 2 ^ (MM - 1)
                                    MM += 1
                                    If MM > 12 Then MM = 1 : YY += 1
                                Loop
                                DD = 1
                                Dim dtNext As DateTime
                                If iNthOccurrence = 5 Then
                                    ' get the last iDayoftheWeek of the month
                                    MM += 1
                                    If MM > 12 Then MM = 1 : YY += 1
                                    dtNext = New DateTime(YY, MM, DD, HH, NN, 0)
                                    dtNext = dtNext.AddDays(-1)
                                    Do Until iDayoftheWeek = dtNext.DayOfWeek
                                        dtNext = dtNext.AddDays(-1)
                                    Loop
                                Else
                                    ' get the first iDayoftheWeek of the month
                                    dtNext = New DateTime(YY, MM, DD, HH, NN, 0)
                                    Do Until iDayoftheWeek = dtNext.DayOfWeek
                                        dtNext = dtNext.AddDays(1)
                                    Loop
                                    If iNthOccurrence > 1 Then
                                        dtNext = dtNext.AddDays(7 * (iNthOccurrence - 1))
                                    End If
                                End If
                                ' The repeat window is measured from this month's occurrence;
                                ' dtNext is the fallback when the window is closed or stepped
                                ' past.
                                If iRunEvery > 0 And iRunFor > 0 Then
                                    Dim dtEndOn As DateTime = dtNextRunTime.AddMinutes(iRunFor)
                                    If dtEndOn > Now() Then
                                        Do While dtNextRunTime < Now
                                            dtNextRunTime = dtNextRunTime.AddMinutes(iRunEvery)
                                        Loop
                                        If dtNextRunTime >= dtEndOn Then dtNextRunTime = dtNext

                                        If dtNextRunTime > dtNext Then dtNextRunTime = dtNext
                                    Else
                                        dtNextRunTime = dtNext
                                    End If
                                Else
                                    dtNextRunTime = dtNext
                                End If
                            End If

                        End If

                End Select

            End If

            ' A time past the stop point returns dtLastRun, so a finished schedule repeats its
            ' last run instead of moving forward.
            If bEndDate And dtNextRunTime > dtStopDate Then
                ' im done
                dtNextRunTime = dtLastRun
            End If

            dtLastRunTime = dtNextRunTime

        End If

        Return dtLastRunTime

    End Function


End Class
