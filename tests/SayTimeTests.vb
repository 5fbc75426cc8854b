''' <summary>SayTime, started as the phone's scheduler starts it at a booked time.</summary>
Public Class SayTimeTests

    ''' <summary>
    ''' With Status 0 the run must neither book a chime nor play a clip, and the Chime that Run
    ''' reads back from the registry after the exit must still be 09:00:00.
    ''' </summary>
    <Fact>
    Public Sub StatusOff_SpeaksAndBooksNothing()
        Dim values = Settings("Status", "0", "Chime", "2026-12-15 09:00:00")
        Dim calls = Run("SayTime", "2026-12-15 09:00:01", values)

        Assert.DoesNotContain(calls, Function(c) c.StartsWith("CeRunAppAtTime"))
        Assert.Equal("", Spoken(calls))
        Assert.Equal("2026-12-15 09:00:00", values("Chime"))
    End Sub

    <Fact>
    Public Sub SpeaksTheChime_ThenStoresAndBooksTheNext()
        ' Interval 15 from a clock of 09:06:30 gives the next quarter, 09:15:00, while the clips
        ' spoken are those of the stored Chime, 09:05, as thetime 9 0 5 AM.
        Dim values = Settings("Status", "1", "intro", "1", "Interval", "15", "Chime", "2026-12-15 09:05:00")
        Dim calls = Run("SayTime", "2026-12-15 09:06:30", values)

        ' The whole sequence is compared in order, so the power calls must come first and last,
        ' and the booking must follow the last clip.
        Assert.Equal({"PowerPolicyNotify 3 1", "SetPowerRequirement WAV1: 2 1 (nil) 0", _
                      "thetime", "9", "0", "5", "AM", Booking & "2026-12-15 09:15:00", _
                      "ReleasePowerRequirement 0x1", "PowerPolicyNotify 3 0"}, calls)
        Assert.Equal(#12/15/2026 9:15:00 AM#, CDate(values("Chime")))
    End Sub

    ''' <summary>The rules of the next chime, as SayTime books it and TalkingClock's Start.</summary>
    Private Shared Function NextChime(ByVal clock As String, ByVal ParamArray changes As String()) As String
        Dim values = Settings(changes)
        values("Status") = "1"
        values("Chime") = clock
        Dim calls = Run("SayTime", clock, values)
        ' Single fails unless exactly one booking line was printed, and the booked text must also
        ' match the Chime left in the registry.
        Dim booked = calls.Single(Function(c) c.StartsWith("CeRunAppAtTime"))
        Assert.Equal(CDate(booked.Substring(Booking.Length)), CDate(values("Chime")))
        Return booked.Substring(Booking.Length)
    End Function

    <Fact>
    Public Sub NextChime_SameDayWindow()
        ' Start and End carry a date of 2000-01-01 and the expected results are all in 2026, so
        ' only their time of day decides the chime.
        Dim window = {"Schedule", "1", "Start", "2000-01-01 08:00:00", "End", "2000-01-01 22:00:00", "Interval", "15"}
        ' Inside: the next step. Before Start: today at Start. After End: tomorrow at Start.
        Assert.Equal("2026-12-15 10:30:00", NextChime("2026-12-15 10:17:42", window))
        Assert.Equal("2026-12-15 08:00:00", NextChime("2026-12-15 06:40:10", window))
        Assert.Equal("2026-12-16 08:00:00", NextChime("2026-12-15 22:10:00", window))
    End Sub

    <Fact>
    Public Sub NextChime_WindowAcrossMidnight()
        Dim window = {"Schedule", "1", "Start", "2000-01-01 22:00:00", "End", "2000-01-01 06:00:00", "Interval", "15"}
        ' The evening part: the next step.
        Assert.Equal("2026-12-15 23:30:00", NextChime("2026-12-15 23:17:42", window))
        ' After midnight: the next step of the same grid, whatever the minute and second.
        Assert.Equal("2026-12-15 02:15:00", NextChime("2026-12-15 02:00:01", window))
        ' A clock exactly on the grid, 02:15:00, is not booked for itself but for the step after
        ' it, 02:30.
        Assert.Equal("2026-12-15 02:15:00", NextChime("2026-12-15 02:05:20", window))
        Assert.Equal("2026-12-15 02:30:00", NextChime("2026-12-15 02:17:42", window))
        Assert.Equal("2026-12-15 02:30:00", NextChime("2026-12-15 02:15:00", window))
        ' Index 7 holds the Interval value, so the grid becomes every 10 minutes, and 00:00:30
        ' books 00:10:00.
        window(7) = "10"
        Assert.Equal("2026-12-15 00:10:00", NextChime("2026-12-15 00:00:30", window))
        ' Between End and Start: today at Start.
        Assert.Equal("2026-12-15 22:00:00", NextChime("2026-12-15 12:00:00", window))
    End Sub

    <Fact>
    Public Sub SpokenTime_TwelveHourClock_ZeroBeforeMinutesOneToNine_NoIntro()
        For Each time In New Dictionary(Of String, String) From {{"00:00", "12 AM"}, {"12:07", "12 0 7 PM"}, {"13:30", "1 30 PM"}}
            ' The clock is fixed at 11:11:11, so the spoken words come from Chime alone, and with
            ' intro 0 there is no thetime clip; 00:00 gives 12 AM with no minute clips.
            Dim values = Settings("Status", "1", "intro", "0", "Chime", "2026-12-15 " & time.Key & ":00")
            Assert.Equal(time.Value, Spoken(Run("SayTime", "2026-12-15 11:11:11", values)))
        Next
    End Sub
End Class
