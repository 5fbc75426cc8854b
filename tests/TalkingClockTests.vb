''' <summary>
''' TalkingClock's window, in this process: its Form1 is shown so that Form1_Load runs, and its
''' menu items are clicked. The registry is the one of the tests' own HOME.
''' </summary>
Public Class TalkingClockTests
    Implements IDisposable

    ''' <summary>
    ''' These libc calls let Captured point file descriptor 1 at a temporary file and then restore
    ''' it, because output written straight to the descriptor is not caught by Console.SetOut.
    ''' </summary>
    Private Declare Function dup Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function dup2 Lib "libc" (ByVal fd As Integer, ByVal fd2 As Integer) As Integer
    Private Declare Function close Lib "libc" (ByVal fd As Integer) As Integer

    ''' <summary>
    ''' This is a second voice folder beside Default, so the voice list has more than one entry to
    ''' choose from. It is made empty in the constructor, which lets the non-recursive delete in
    ''' Dispose remove it.
    ''' </summary>
    Private Shared ReadOnly Second As String = Sounds & "Second"
    ''' <summary>
    ''' GetTempFileName creates the empty file at once; SetClock overwrites it with a zone and
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly Zone As String = Path.GetTempFileName()
    ''' <summary>
    ''' This is TZ as the test found it, possibly Nothing, so that Dispose can put it back.
    ''' </summary>
    Private ReadOnly OwnZone As String = Environment.GetEnvironmentVariable("TZ")

    Public Sub New()
        ' xUnit makes a new instance for each test, so every test starts from freshly installed
        ' settings and clips under the process's HOME.
        Install(Environment.GetEnvironmentVariable("HOME"))
        Directory.CreateDirectory(Second)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Second)
        Environment.SetEnvironmentVariable("TZ", OwnZone)
        ' Clearing the cache drops the zone read from the temporary file, so later calls to Now
        ' use the restored TZ.
        TimeZoneInfo.ClearCachedData()
        File.Delete(Zone)
    End Sub

    ''' <summary>Stores the shipped settings with the given changes, and opens the window.</summary>
    Private Function Open(ByVal ParamArray changes As String()) As TalkingClock.Form1
        ' Every name from Settings is written, so a value left by an earlier test in the same HOME
        ' is replaced.
        Using key = Registry.CurrentUser.CreateSubKey("Software\TalkingClock")
            For Each value In Settings(changes)
                key.SetValue(value.Key, value.Value)
            Next
        End Using
        Dim form As New TalkingClock.Form1()
        ' Show raises Load, so the form has read the registry before the caller asserts on its
        ' controls.
        form.Show()
        Return form
    End Function

    Private Shared Function Stored(ByVal name As String) As String
        Using key = Registry.CurrentUser.OpenSubKey("Software\TalkingClock")
            Return CStr(key.GetValue(name))
        End Using
    End Function

    Private Shared Function Find(ByVal items As Menu.MenuItemCollection, ByVal text As String) As MenuItem
        For Each item As MenuItem In items
            ' The search is depth-first: an item whose text matches is returned, otherwise its
            ' submenus are searched. Nothing means no item has that text, and Click would then
            ' throw on PerformClick.
            Dim found = If(item.Text = text, item, Find(item.MenuItems, text))
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Shared Sub Click(ByVal form As Form, ByVal text As String)
        Find(form.Menu.MenuItems, text).PerformClick()
    End Sub

    Private Shared Function Shown(ByVal form As Form, ByVal name As String) As Control
        ' The control is looked up by Name among the form's direct children only.
        Return form.Controls(name)
    End Function

    ''' <summary>The coredll stand-in's lines while action runs: it prints to this process's stdout.</summary>
    Private Shared Function Captured(ByVal action As Action) As String()
        Dim file = Path.GetTempFileName()
        ' dup keeps a copy of the real stdout so it can be restored, and dup2 then makes
        ' descriptor 1 refer to the temporary file while action runs.
        Dim saved = dup(1)
        Using stream As New FileStream(file, FileMode.Create)
            dup2(stream.SafeFileHandle.DangerousGetHandle().ToInt32(), 1)
            Try
                action()
            Finally
                ' Restoring happens in Finally, so a failing action does not leave stdout writing
                ' into the file, and the saved copy is closed afterwards.
                dup2(saved, 1)
                close(saved)
            End Try
        End Using
        ' The file is read only after the stream is disposed and descriptor 1 is restored.
        Dim text = IO.File.ReadAllText(file)
        IO.File.Delete(file)
        Return Calls(text)
    End Function

    ''' <summary>
    ''' Runs action, closes the message box that it shows and returns the box's text, which Mono's
    ''' message box keeps in its field msgbox_text.
    ''' </summary>
    Private Shared Function Answered(ByVal action As Action) As String
        Dim text As String = Nothing
        ' The timer's Tick runs on the UI thread while the message box's modal loop pumps
        ' messages, which is how the box is found and closed while action is still waiting on it.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       ' ToList copies the matches before any is closed, since
                                       ' closing changes OpenForms. If no box ever opens, text
                                       ' stays Nothing.
                                       For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                           text = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return text
    End Function

    ''' <summary>
    ''' Fixes this process's clock at hour:minute today (the seconds run on), with a time zone of
    ''' its own: a TZif file whose one offset takes UTC there.
    ''' </summary>
    Private Sub SetClock(ByVal hour As Integer, ByVal minute As Integer)
        Dim utc = DateTime.UtcNow
        ' This is the offset in minutes from UTC to the wanted time, folded into -720 to 719. For
        ' example, 10:17 wanted at UTC 23:50 gives 617 - 1430 = -813; VB's Mod keeps the sign, so
        ' -813 + 1440 + 720 = 1347, Mod 1440 = 1347, and less 720 gives 627, which is +10:27 and
        ' lands on 10:17 the next day.
        Dim offset = ((hour * 60 + minute - utc.Hour * 60 - utc.Minute) Mod 1440 + 1440 + 720) Mod 1440 - 720
        Using w As New BinaryWriter(File.Create(Zone))
            w.Write(Text.Encoding.ASCII.GetBytes("TZif"))
            ' These are the version byte, 0, and the 15 reserved bytes, so only this one data
            ' block follows.
            w.Write(New Byte(15) {})
            ' These are the six header counts, big-endian: no UT or standard indicators, no leap
            ' seconds, no transitions, one local time type and four abbreviation bytes. Then comes
            ' that type's UT offset in seconds.
            For Each number In {0, 0, 0, 0, 1, 4, offset * 60}
                w.Write(BitConverter.GetBytes(Net.IPAddress.HostToNetworkOrder(number)))
            Next
            ' These are the type's isdst and abbreviation-index bytes, both 0, then the four
            ' abbreviation bytes the header counted: TST and its NUL.
            w.Write(Text.Encoding.ASCII.GetBytes(ChrW(0) & ChrW(0) & "TST" & ChrW(0)))
        End Using
        Environment.SetEnvironmentVariable("TZ", Zone)
        TimeZoneInfo.ClearCachedData()
        ' The assertion makes a test fail here if the zone did not take effect, rather than later
        ' with a wrong chime.
        Assert.Equal(hour * 60 + minute, Now.Hour * 60 + Now.Minute)
    End Sub

    <Fact>
    Public Sub Opens_ShowingTheSettings()
        Using form = Open("Status", "1", "intro", "1", "Schedule", "1", "Start", "2000-01-01 21:30:00", _
                          "End", "2000-01-01 06:15:00", "Interval", "30", "Chime", "12/16/2026 02:30:00")
            Assert.EndsWith("= ON", Shown(form, "Label1").Text)
            Assert.NotNull(Find(form.Menu.MenuItems, "Set Intro OFF"))
            Assert.NotNull(Find(form.Menu.MenuItems, "Set Schedule OFF"))
            Assert.True(Shown(form, "DateTimePicker1").Visible)
            Assert.Equal(New TimeSpan(21, 30, 0), CType(Shown(form, "DateTimePicker1"), DateTimePicker).Value.TimeOfDay)
            Assert.Equal(New TimeSpan(6, 15, 0), CType(Shown(form, "DateTimePicker2"), DateTimePicker).Value.TimeOfDay)
            Assert.Equal("Set every 30", Shown(form, "Label2").Text)
            Dim voices = CType(Shown(form, "ComboBox2"), ComboBox)
            ' The voice list must match the folders under Sounds in the order GetDirectories gives
            ' them.
            Assert.Equal(Directory.GetDirectories(Sounds).Select(Function(d) Path.GetFileName(d)), voices.Items.Cast(Of String))
            Assert.Contains("Second", voices.Items.Cast(Of String))
            Assert.Equal("Default", voices.SelectedItem)
            ' Chime is shown as the stored text, not reformatted as a date.
            Assert.Equal("Next Chime Will be on: 12/16/2026 02:30:00", Shown(form, "Label4").Text)
        End Using
        Using form = Open("Status", "0", "intro", "0", "Schedule", "0")
            Assert.EndsWith("= OFF", Shown(form, "Label1").Text)
            Assert.NotNull(Find(form.Menu.MenuItems, "Set Intro ON"))
            Assert.NotNull(Find(form.Menu.MenuItems, "Set Schedule ON"))
            Assert.False(Shown(form, "DateTimePicker1").Visible)
            Assert.False(Shown(form, "DateTimePicker2").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Start_StoresShowsAndBooksTheNextChime()
        Using form = Open("Status", "0", "Schedule", "0", "Interval", "15")
            ' SetClock runs after Open, so only Start sees 10:17; with Interval 15 and no
            ' schedule, the next chime is 10:30 today.
            SetClock(10, 17)
            Dim calls = Captured(Sub() Click(form, "Start"))

            Dim chime = Today.AddHours(10).AddMinutes(30)
            Assert.Equal("1", Stored("Status"))
            Assert.EndsWith("= ON", Shown(form, "Label1").Text)
            Assert.Equal(chime, CDate(Stored("Chime")))
            Assert.Equal("Next Chime Will be on: " & chime, Shown(form, "Label4").Text)
            ' The click must print the booking alone, in yyyy-MM-dd HH:mm:ss, with no sound or
            ' power call.
            Assert.Equal({Booking & chime.ToString("yyyy-MM-dd HH:mm:ss")}, calls)
        End Using
    End Sub

    <Fact>
    Public Sub Stop_StoresOffAndBooksSayTimeOneSecondLater()
        Using form = Open("Status", "1")
            ' before loses its fraction of a second by a round trip through text, since the
            ' booking has whole seconds; after keeps it, so the booked second must lie between the
            ' two.
            Dim before = CDate(Now.AddSeconds(1).ToString("yyyy-MM-dd HH:mm:ss"))
            Dim calls = Captured(Sub() Click(form, "Stop"))
            Dim after = Now.AddSeconds(1)

            Assert.Equal("0", Stored("Status"))
            Assert.EndsWith("= OFF", Shown(form, "Label1").Text)
            Dim booked = CDate(calls.Single().Substring(Booking.Length))
            Assert.InRange(booked, before, after)
        End Using
    End Sub

    <Fact>
    Public Sub SetInterval_StoresTheChosenInterval()
        Using form = Open("Interval", "15")
            ' The item shown is 30 min, while the registry must get only the number 30.
            CType(Shown(form, "ComboBox1"), ComboBox).SelectedItem = "30 min"
            Click(form, "Set Interval")

            Assert.Equal("30", Stored("Interval"))
            Assert.Equal("Set every 30 min", Shown(form, "Label2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub SetInterval_WithNothingChosen_AsksAndKeepsTheInterval()
        Using form = Open("Interval", "15")
            Assert.Equal("Please select an interval", Answered(Sub() Click(form, "Set Interval")))
            ' Nothing was selected, so Interval keeps the 15 that Open stored.
            Assert.Equal("15", Stored("Interval"))
        End Using
    End Sub

    <Fact>
    Public Sub SetIntro_StoresAndFlipsTheCaption()
        Using form = Open("intro", "0")
            Click(form, "Set Intro ON")
            Assert.Equal("1", Stored("intro"))
            Click(form, "Set Intro OFF")
            Assert.Equal("0", Stored("intro"))
            Assert.NotNull(Find(form.Menu.MenuItems, "Set Intro ON"))
        End Using
    End Sub

    <Fact>
    Public Sub SetSchedule_StoresFlipsTheCaptionAndShowsThePickers()
        Using form = Open("Schedule", "0")
            Click(form, "Set Schedule ON")
            Assert.Equal("1", Stored("Schedule"))
            Assert.True(Shown(form, "DateTimePicker1").Visible And Shown(form, "DateTimePicker2").Visible)
            Click(form, "Set Schedule OFF")
            Assert.Equal("0", Stored("Schedule"))
            Assert.False(Shown(form, "DateTimePicker1").Visible Or Shown(form, "DateTimePicker2").Visible)
            Assert.NotNull(Find(form.Menu.MenuItems, "Set Schedule ON"))
        End Using
    End Sub

    <Fact>
    Public Sub SetScheduleTime_StoresThePickers()
        Using form = Open("Schedule", "1")
            ' Only the time of day is compared afterwards, because the pickers carry today's date.
            CType(Shown(form, "DateTimePicker1"), DateTimePicker).Value = Today.AddHours(21).AddMinutes(45)
            CType(Shown(form, "DateTimePicker2"), DateTimePicker).Value = Today.AddHours(5).AddMinutes(30)
            Click(form, "Set Schedule Time")

            Assert.Equal(New TimeSpan(21, 45, 0), CDate(Stored("Start")).TimeOfDay)
            Assert.Equal(New TimeSpan(5, 30, 0), CDate(Stored("End")).TimeOfDay)
        End Using
    End Sub

    <Fact>
    Public Sub SetFolder_StoresTheChosenVoice()
        Using form = Open("dir", "Default")
            CType(Shown(form, "ComboBox2"), ComboBox).SelectedItem = "Second"
            ' Answered closes the confirmation box so that the click returns and the stored dir
            ' can be read.
            Assert.Equal("Chime Folder: Second", Answered(Sub() Click(form, "Set Folder")))
            Assert.Equal("Second", Stored("dir"))
        End Using
    End Sub

    <Fact>
    Public Sub TestSound_SpeaksTheTimeNow()
        Using form = Open("intro", "0")
            SetClock(9, 5)
            ' With intro 0, thetime is still expected first, and 9:05 gives the zero clip before
            ' 5.
            Assert.Equal({"thetime", "9", "0", "5", "AM"}, Captured(Sub() Click(form, "Test Sound")))
        End Using
    End Sub

    <Fact>
    Public Sub Exit_EndsTheProgram()
        ' Application.Run holds this thread until the form's loop ends. The first tick clicks
        ' Exit, and only if the loop is still running at the next tick does the handler close the
        ' form itself and set closed.
        Dim form As New TalkingClock.Form1()
        Dim clicked = False, closed = False
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       If clicked Then
                                           closed = True
                                           form.Close()
                                       Else
                                           clicked = True
                                           Click(form, "Exit")
                                       End If
                                   End Sub
            timer.Start()
            Application.Run(form)
        End Using
        Assert.True(clicked)
        Assert.False(closed, "Exit did not end the program")
    End Sub

    <Fact>
    Public Sub SpokenTime_TwelveHourClock_ZeroBeforeMinutesOneToNine()
        Using form = Open()
            For Each time In {New TimeSpan(0, 0, 0), New TimeSpan(12, 7, 0), New TimeSpan(13, 30, 0)}
                SetClock(time.Hours, time.Minutes)
                ' The hour picks the expected line: 0 gives 12 AM with no minute clips, 12:07
                ' gives 12 0 7 PM, and 13:30 gives 1 30 PM.
                Dim expected = {"thetime 12 AM", "thetime 12 0 7 PM", "thetime 1 30 PM"}(Array.IndexOf({0, 12, 13}, time.Hours))
                Assert.Equal(expected, Spoken(Captured(Sub() Click(form, "Test Sound"))))
            Next
        End Using
    End Sub

    ''' <summary>Menu > Start at hour:minute today with the given settings; returns the stored Chime.</summary>
    Private Function StartAt(ByVal hour As Integer, ByVal minute As Integer, ByVal settings As String()) As Date
        Using form = Open(settings)
            ' The clock is set after Open, so only Start runs at the given time.
            SetClock(hour, minute)
            Captured(Sub() Click(form, "Start"))
            Return CDate(Stored("Chime"))
        End Using
    End Function

    <Fact>
    Public Sub Start_NextChime_SameDayWindow()
        Dim window = {"Schedule", "1", "Start", "2000-01-01 08:00:00", "End", "2000-01-01 22:00:00", "Interval", "15"}
        ' Subtracting Today gives the offset from midnight, so 1 day 8 hours means tomorrow at
        ' Start for a clock past End.
        Assert.Equal(New TimeSpan(10, 30, 0), StartAt(10, 17, window) - Today)
        Assert.Equal(New TimeSpan(8, 0, 0), StartAt(6, 40, window) - Today)
        Assert.Equal(New TimeSpan(1, 8, 0, 0), StartAt(22, 10, window) - Today)
    End Sub

    <Fact>
    Public Sub Start_NextChime_WindowAcrossMidnight()
        Dim window = {"Schedule", "1", "Start", "2000-01-01 22:00:00", "End", "2000-01-01 06:00:00", "Interval", "15"}
        Assert.Equal(New TimeSpan(23, 30, 0), StartAt(23, 17, window) - Today)
        Assert.Equal(New TimeSpan(2, 15, 0), StartAt(2, 0, window) - Today)
        Assert.Equal(New TimeSpan(2, 15, 0), StartAt(2, 5, window) - Today)
        ' 12:00 lies between End 06:00 and Start 22:00, so the chime is today at 22:00.
        Assert.Equal(New TimeSpan(22, 0, 0), StartAt(12, 0, window) - Today)
    End Sub
End Class
