' Settings form for a Windows CE talking clock that keeps all its state as values under the
' current user's Software\TalkingClock registry key (Status, intro, Schedule, Start, End,
' Interval, dir, Chime) and starts SayTime.exe at each chime through CeRunAppAtTime. Loading
' copies those values into labels, menu captions, pickers and combo boxes and stacks the controls
' in rows. Turning the clock on works out the next chime from Interval and the optional Start/End
' window, then writes it to Chime, shows it, and registers the launch. The other menu handlers
' each write one setting, and one of them speaks the current time by playing wav clips from the
' chosen voice folder. Every handler only opens the key, never creates it, so the key must already
' exist.
Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices

Public Class Form1

    ''' <summary>
    ''' Calls with only SND_FILENAME leave out SND_ASYNC, so each call returns after its clip ends;
    ''' this keeps the clips in MenuItem11_Click in order.
    ''' </summary>
    Public Declare Function PlaySoundwav Lib "COREDLL.dll" Alias _
     "PlaySound" (ByVal szSound As String, ByVal hMod As IntPtr, _
     ByVal flags As Integer) As Integer

    Private Const SND_ASYNC As Int32 = &H1              ' play asynchronously
    Public Const SND_SYNC As Int32 = &H0                ' play synchronously (default)

    Private Const SND_FILENAME As Int32 = &H20000       ' name is a file name

    ''' <summary>
    ''' Mirrors the Win32 SYSTEMTIME layout of eight 16-bit fields in this exact order, because it
    ''' is passed ByRef to CeRunAppAtTime; changing the field order or the Short type would misplace
    ''' the date parts.
    ''' </summary>
    Public Structure SystemTime
        Public m_year, m_month, m_dayOfWeek, m_day, m_hour, m_minute, m_second, m_milliseconds As Short

        Public Sub New(ByVal value As System.DateTime)
            m_year = CShort(value.Year)
            m_month = CShort(value.Month)
            ' DayOfWeek counts Sunday as 0, the same numbering SYSTEMTIME uses.
            m_dayOfWeek = CShort(value.DayOfWeek)
            m_day = CShort(value.Day)
            m_hour = CShort(value.Hour)
            m_minute = CShort(value.Minute)
            m_second = CShort(value.Second)
            m_milliseconds = CShort(value.Millisecond)
        End Sub
    End Structure

    ''' <summary>
    ''' Registers an executable to be launched at the given local time; every chime the form sets up
    ''' goes through this call with SayTime.exe.
    ''' </summary>
    <DllImport("coredll", EntryPoint:="CeRunAppAtTime")> _
    Protected Shared Function CeRunAppAtTime(ByVal pwszAppName As String, ByRef lpTime As SystemTime) As Boolean
    End Function

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
            Application.Exit()
    End Sub
    ''' <summary>
    ''' Settings are stored as text and compared as text here; any Status other than "0", including
    ''' a missing value, shows ON.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rk As RegistryKey
        Dim Dir As String
        Dim FList As String()
        rk = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        If rk.GetValue("Status") = "0" Then
            Label1.Text = "telveVel's Talking Clock = OFF"
        Else
            Label1.Text = "telveVel's Talking Clock = ON"
        End If
        If rk.GetValue("intro") = "1" Then
            MenuItem6.Text = "Set Intro OFF"
        Else
            MenuItem6.Text = "Set Intro ON"
        End If
        If rk.GetValue("Schedule") = "1" Then
            MenuItem7.Text = "Set Schedule OFF"
        Else
            MenuItem7.Text = "Set Schedule ON"
            DateTimePicker1.Visible = False
            DateTimePicker2.Visible = False
        End If
        DateTimePicker1.Format = DateTimePickerFormat.Time
        DateTimePicker1.ShowUpDown = True
        ' CDate parses the text that MenuItem8_Click saved with ToString, so the text is read back
        ' in the same culture that wrote it.
        DateTimePicker1.Value = CDate(rk.GetValue("Start"))

        DateTimePicker2.Format = DateTimePickerFormat.Time
        DateTimePicker2.ShowUpDown = True
        DateTimePicker2.Value = CDate(rk.GetValue("End"))

        ' Rows are stacked top-down: each row's Y is the sum of the heights above it plus 2 px per
        ' gap, and each row's label and control share the form width.
        Label1.Location = New Point(0, 0)
        Label1.Width = Me.Width
        Label5.Location = New Point(0, Label1.Height + 2)
        ' Me.Width / 3 is a Double rounded into the Integer width; at a width of 240 the label is
        ' 78 px and the picker starts at x 80 with a width of 156.
        Label5.Width = (Me.Width / 3) - 2
        DateTimePicker1.Location = New Point(Label5.Width + 2, Label1.Height + 2)
        DateTimePicker1.Width = (2 * (Me.Width / 3)) - 4

        Label6.Location = New Point(0, Label1.Height + DateTimePicker1.Height + 4)
        Label6.Width = (Me.Width / 3) - 2
        DateTimePicker2.Location = New Point(Label5.Width + 2, Label1.Height + DateTimePicker1.Height + 4)
        DateTimePicker2.Width = (2 * (Me.Width / 3)) - 4

        Label2.Location = New Point(0, Label1.Height + DateTimePicker1.Height + DateTimePicker2.Height + 6)
        Label2.Width = (Me.Width / 2) - 2
        Label2.Text = "Set every " & rk.GetValue("Interval")
        ComboBox2.Location = New Point(Label2.Width + 4, Label1.Height + DateTimePicker1.Height + DateTimePicker2.Height + 6)
        ComboBox2.Width = (Me.Width / 2) - 4

        ' Each subfolder of Sounds is one voice, offered by its folder name.
        FList = Directory.GetDirectories("\Storage Card\Program Files\TalkingClock\Sounds", "*")
        ComboBox2.Items.Clear()
        For Each Dir In FList
            ' The last part of each full path is the voice folder name that is stored as "dir",
            ' whichever separator the system puts before it.
            ComboBox2.Items.Add(Path.GetFileName(Dir))
        Next
        ComboBox2.Refresh()
        ' Selects the entry whose text equals the saved folder name.
        ComboBox2.SelectedItem = rk.GetValue("dir")

        Label3.Location = New Point(0, Label1.Height + DateTimePicker1.Height + DateTimePicker2.Height + Label2.Height + 8)
        Label3.Width = (Me.Width / 2) - 2
        ComboBox1.Location = New Point(Label3.Width + 1, Label1.Height + DateTimePicker1.Height + DateTimePicker2.Height + ComboBox2.Height + 8)
        ComboBox1.Width = (Me.Width / 2) - 2

        Label4.Location = New Point(0, Label1.Height + DateTimePicker1.Height + DateTimePicker2.Height + ComboBox2.Height + ComboBox1.Height + 10)
        Label4.Width = Me.Width
        ' Shows the chime time that MenuItem3_Click last wrote.
        Label4.Text = "Next Chime Will be on: " & rk.GetValue("Chime")
        rk.Close()
    End Sub

    ''' <summary>
    ''' Turns the clock on. With Schedule on, a same-day window (Start before End) and an overnight
    ''' window each split into three cases by where the current time falls; without a schedule the
    ''' plain grid rule is used. Every branch writes one time to Chime and Label4 and passes it to
    ''' CeRunAppAtTime.
    ''' </summary>
    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        Dim rk As RegistryKey
        Dim st As SystemTime
        Dim i As Integer
        Dim ET As TimeSpan
        rk = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        rk.SetValue("Status", "1")
        Label1.Text = "telveVel's Talking Clock = ON"
        If rk.GetValue("Schedule") = 1 Then
            ' TimeValue drops the date part, so only clock times are compared.
            If Date.Compare(TimeValue(CStr(rk.GetValue("Start"))), TimeValue(CStr(rk.GetValue("End")))) < 0 Then
                If ((Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("Start")))) >= 0) And (Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("End")))) <= 0)) Then
                    i = 1
                    ' Each candidate is the top of the current hour plus Interval × i minutes,
                    ' with seconds zeroed; the loop stops at the first candidate not before now.
                    ' At 10:37:20 with Interval 15, i runs to 3 and gives 10:45:00. The result is
                    ' not compared with End here.
                    While Date.Compare(Now, Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second)) > 0
                        i += 1
                    End While
                    ' Now is read again in each expression, so the stored, shown and scheduled
                    ' times are computed separately.
                    rk.SetValue("Chime", Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second))
                    Label4.Text = "Next Chime Will be on: " & Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second)
                    st = New SystemTime(Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second))
                    CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", st)
                ElseIf (Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("Start")))) <= 0) And (Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("End")))) < 0) Then
                    ET = New TimeSpan
                    ET = TimeValue(CDate(rk.GetValue("Start"))) - TimeValue(Date.Now)
                    st = New SystemTime(Now.AddMinutes(ET.TotalMinutes))
                    rk.SetValue("Chime", Now.AddMinutes(ET.TotalMinutes))
                    Label4.Text = "Next Chime Will be on: " & Now.AddMinutes(ET.TotalMinutes)
                    CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", st)
                ElseIf (Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("Start")))) > 0) And (Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("End")))) >= 0) Then
                    ET = New TimeSpan
                    ET = Date.Now.Date.AddDays(1) - Date.Now
                    st = New SystemTime(Now.Add(ET).AddHours(TimeValue(CStr(rk.GetValue("Start"))).Hour).AddMinutes(TimeValue(CStr(rk.GetValue("Start"))).Minute))
                    rk.SetValue("Chime", Now.Add(ET).AddHours(TimeValue(CStr(rk.GetValue("Start"))).Hour).AddMinutes(TimeValue(CStr(rk.GetValue("Start"))).Minute))
                    Label4.Text = "Next Chime Will be on: " & Now.Add(ET).AddHours(TimeValue(CStr(rk.GetValue("Start"))).Hour).AddMinutes(TimeValue(CStr(rk.GetValue("Start"))).Minute)
                    CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", st)
                End If
            Else
                ' Overnight window, evening part (at or after Start and past End): the same
                ' hour-based grid search as the same-day case.
                If (Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("Start")))) >= 0) And (Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("End")))) > 0) Then
                    i = 1
                    While Date.Compare(Now, Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second)) > 0
                        i += 1
                    End While

                    rk.SetValue("Chime", Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second))
                    Label4.Text = "Next Chime Will be on: " & Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second)
                    CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", New SystemTime(Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second)))
                ElseIf (Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("Start")))) < 0) And (Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("End")))) < 0) Then
                    ' Overnight window, now after midnight and before End. The next slot is the
                    ' seconds to the next whole minute plus the minutes to the next Interval
                    ' boundary. At 02:37:20 with Interval 15, secondsneeded is 40, ChimeMinutes
                    ' becomes 37 - 30 = 7 and then 15 - 7 = 8, so the chime is 02:37:20 + 7 min
                    ' 40 s = 02:45:00.
                    Dim timeNow As DateTime = Date.Now
                    Dim secondsneeded As Integer
                    If timeNow.Second = 0 Then
                        ' A whole minute: one minute is left out of ChimeMinutes below.
                        secondsneeded = 60
                    Else
                        secondsneeded = 60 - timeNow.Second
                    End If
                    Dim ChimeMinutes As Integer
                    ' For 60 the boundary is the next hour: at 02:37:20 ChimeMinutes is 23 and the
                    ' chime is 02:37:20 + 22 min 40 s = 03:00:00.
                    If rk.GetValue("Interval") = "60" Then
                        ChimeMinutes = 60 - timeNow.Minute
                    Else
                        ' ChimeMinutes is the remainder of the minute on the Interval grid. The
                        ' integer part of Minute / Interval is taken by cutting its text at the
                        ' dot, so 37 / 15 = 2.466... gives 2, and minutes 0 to 14 give 0.
                        ChimeMinutes = timeNow.Minute - (rk.GetValue("Interval") * ((timeNow.Minute / rk.GetValue("Interval")).ToString.Split(".")(0)))
                        ' A remainder of zero means the minute sits on the grid, so a full
                        ' Interval is waited. At 02:30:20 with Interval 15 this gives 15 and a
                        ' chime of 02:45:00.
                        If ChimeMinutes = "0" Then
                            ChimeMinutes = rk.GetValue("Interval")
                        Else
                            ChimeMinutes = rk.GetValue("Interval") - ChimeMinutes
                        End If
                    End If
                    ' On a whole minute the missing minute returns as the 60 seconds. At 02:40:00
                    ' with Interval 15, ChimeMinutes is 5, so 4 min + 60 s gives 02:45:00.
                    rk.SetValue("Chime", timeNow.AddMinutes(ChimeMinutes - 1).AddSeconds(secondsneeded))
                    Label4.Text = "Next Chime Will be on: " & timeNow.AddMinutes(ChimeMinutes - 1).AddSeconds(secondsneeded)
                    CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", New SystemTime(timeNow.AddMinutes(ChimeMinutes - 1).AddSeconds(secondsneeded)))
                ElseIf Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("Start")))) < 0 And Date.Compare(CDate(TimeValue(Now).ToString), TimeValue(CStr(rk.GetValue("End")))) >= 0 Then
                    ET = New TimeSpan
                    ET = TimeValue(CDate(rk.GetValue("Start"))) - TimeValue(Date.Now)
                    st = New SystemTime(Now.AddMinutes(ET.TotalMinutes))
                    rk.SetValue("Chime", Now.AddMinutes(ET.TotalMinutes))
                    Label4.Text = "Next Chime Will be on: " & Now.AddMinutes(ET.TotalMinutes)
                    CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", st)
                End If
            End If
        Else
            ' No schedule: the next chime is on the Interval grid counted from the top of the
            ' hour. With Interval 60 at 10:37:20, the first candidate is 11:00:00.
            i = 1
            While Date.Compare(Now, Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second)) > 0
                i += 1
            End While
            rk.SetValue("Chime", Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second))
            Label4.Text = "Next Chime Will be on: " & Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second)
            st = New SystemTime(Now.AddMinutes(rk.GetValue("Interval") * i - Now.Minute).AddSeconds(0 - Now.Second))
            CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", st)
        End If
        rk.Close()
    End Sub

    ''' <summary>
    ''' Status is saved and the key closed before SayTime.exe is scheduled one second ahead, so the
    ''' new value is in place when it starts.
    ''' </summary>
    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        Dim rk As RegistryKey
        Dim StartTime As SystemTime
        rk = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        rk.SetValue("Status", "0")
        rk.Close()
        StartTime = New SystemTime(Now.AddSeconds(1))
        CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", StartTime)
        Label1.Text = "telveVel's Talking Clock = OFF"
    End Sub

    ''' <summary>
    ''' Maps the caption to the bare number stored as Interval. No selection compares equal to ""
    ''' and shows the prompt; any other caption leaves Interval unchanged. The label is then filled
    ''' from the registry, so it shows the stored value.
    ''' </summary>
    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        Dim rk As RegistryKey
        rk = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        If ComboBox1.SelectedItem = "" Then
            MsgBox("Please select an interval", MsgBoxStyle.OkOnly)
        ElseIf ComboBox1.SelectedItem = "5 min" Then
            rk.SetValue("Interval", "5")
        ElseIf ComboBox1.SelectedItem = "10 min" Then
            rk.SetValue("Interval", "10")
        ElseIf ComboBox1.SelectedItem = "15 min" Then
            rk.SetValue("Interval", "15")
        ElseIf ComboBox1.SelectedItem = "30 min" Then
            rk.SetValue("Interval", "30")
        ElseIf ComboBox1.SelectedItem = "60 min" Then
            rk.SetValue("Interval", "60")
        End If
        Label2.Text = "Set every " & rk.GetValue("Interval") & " min"
        rk.Close()
    End Sub

    ''' <summary>
    ''' The menu caption, set at load from the registry, decides which way to toggle.
    ''' </summary>
    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        Dim rk As RegistryKey
        rk = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        If MenuItem6.Text = "Set Intro ON" Then
            rk.SetValue("intro", "1")
            MenuItem6.Text = "Set Intro OFF"
        Else
            rk.SetValue("intro", "0")
            MenuItem6.Text = "Set Intro ON"
        End If
        rk.Close()
    End Sub

    ''' <summary>
    ''' Toggles Schedule the same way and shows or hides the Start/End pickers to match.
    ''' </summary>
    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem7.Click
        Dim rk As RegistryKey
        rk = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        If MenuItem7.Text = "Set Schedule ON" Then
            rk.SetValue("Schedule", "1")
            MenuItem7.Text = "Set Schedule OFF"
            DateTimePicker1.Visible = True
            DateTimePicker2.Visible = True
        Else
            rk.SetValue("Schedule", "0")
            MenuItem7.Text = "Set Schedule ON"
            DateTimePicker1.Visible = False
            DateTimePicker2.Visible = False
        End If
        rk.Close()
    End Sub

    ''' <summary>
    ''' Stores the full picker values as text; the readers pass them through TimeValue or CDate, and
    ''' MenuItem3_Click only uses their time of day.
    ''' </summary>
    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        Dim rk As RegistryKey
        rk = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        rk.SetValue("Start", DateTimePicker1.Value.ToString)
        rk.SetValue("End", DateTimePicker2.Value.ToString)
        rk.Close()
    End Sub

    ''' <summary>
    ''' Plays thetime.wav, then the 12-hour hour clip, then a "0" clip for minutes 1 to 9, then the
    ''' minute clip, then AM.wav or PM.wav. For example, 00:05 plays thetime, 12, 0, 5, AM, and
    ''' 13:00 plays thetime, 1, PM.
    ''' </summary>
    Private Sub MenuItem11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem11.Click
        Dim rk As RegistryKey
        Dim tmhour As String
        Dim ampm As String
        rk = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & rk.GetValue("dir") & "\" & "thetime.wav", IntPtr.Zero, SND_FILENAME)
        tmhour = ""
        ampm = ""
        ' The time is read once, so the hour and the minute spoken are of the same moment even
        ' when a clip plays past a minute or an hour.
        Dim Now As Date = Date.Now
        ' Converts to the 12-hour clock: hour 0 becomes 12 AM, 12 stays 12 PM, and 13–23 drop by
        ' 12.
        If Now.Hour = 0 Then
            tmhour = 12
            ampm = "AM"
        ElseIf Now.Hour = 12 Then
            tmhour = Now.Hour
            ampm = "PM"
        ElseIf Now.Hour > 12 Then
            tmhour = Now.Hour - 12
            ampm = "PM"
        Else
            tmhour = Now.Hour
            ampm = "AM"
        End If
        PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & rk.GetValue("dir") & "\" & tmhour & ".wav", IntPtr.Zero, SND_FILENAME)
        ' "00" is converted to the number 0, so the minute clips are skipped only on the hour.
        If Now.Minute <> "00" Then
            If Now.Minute < 10 Then
                PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & rk.GetValue("dir") & "\" & "0.wav", IntPtr.Zero, SND_FILENAME)
            End If
            PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & rk.GetValue("dir") & "\" & Now.Minute & ".wav", IntPtr.Zero, SND_FILENAME)
        End If
        PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & rk.GetValue("dir") & "\" & ampm & ".wav", IntPtr.Zero, SND_FILENAME)
        rk.Close()
    End Sub

    ''' <summary>
    ''' The saved folder name is used to build every clip path in MenuItem11_Click and to select the
    ''' voice again at load.
    ''' </summary>
    Private Sub MenuItem10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem10.Click
        Dim rk As RegistryKey
        rk = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        rk.SetValue("dir", ComboBox2.SelectedItem)
        rk.Close()
        MsgBox("Chime Folder: " & ComboBox2.SelectedItem)
    End Sub
End Class
