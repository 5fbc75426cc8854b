''' <summary>TimeNow: speaks the time now.</summary>
Public Class TimeNowTests

    <Fact>
    Public Sub SpeaksTheTimeNow()
        ' intro is 0, yet thetime still comes first, since Form1_Load plays it without reading
        ' intro; five past nine gives 9 0 5.
        Dim calls = Run("TimeNow", "2026-12-15 09:05:20", Settings("intro", "0"))

        Assert.Equal({"thetime", "9", "0", "5", "AM"}, calls)
    End Sub

    <Fact>
    Public Sub SpokenTime_TwelveHourClock_ZeroBeforeMinutesOneToNine()
        For Each time In New Dictionary(Of String, String) From {{"00:00", "12 AM"}, {"12:07", "12 0 7 PM"}, {"13:30", "1 30 PM"}}
            Assert.Equal("thetime " & time.Value, Spoken(Run("TimeNow", "2026-12-15 " & time.Key & ":20", Settings())))
        Next
    End Sub
End Class
