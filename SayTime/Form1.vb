' Says the last stored chime time aloud by playing WAV files in a row, then works out the next
' chime time from the TalkingClock registry settings, writes it back as "Chime" and asks
' CeRunAppAtTime to launch SayTime.exe again at that moment. All the work happens in the Load
' handler, in a fixed order: it enters unattended mode, holds a power requirement on WAV1:, makes
' the announcement, schedules the next run, then releases both and exits. Each run therefore
' announces the time that the run before it scheduled.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Public Class Form1

    ''' <summary>
    ''' CeRunAppAtTime receives this ByRef and marshals it field by field, so the order and the
    ''' 16-bit width of the eight fields must match the Win32 SYSTEMTIME layout.
    ''' </summary>
    Public Structure SystemTime ' custom structure to pass to CeRunAppAtTime API; don't change it

        Public m_year As Short
        Public m_month As Short
        Public m_dayOfWeek As Short
        Public m_day As Short
        Public m_hour As Short
        Public m_minute As Short
        Public m_second As Short
        Public m_milliseconds As Short

        ''' <summary>
        ''' Copies each part of the Date. DayOfWeek becomes 0 for Sunday through 6 for Saturday, and
        ''' milliseconds fall in 0 to 999, so every value fits in a Short.
        ''' </summary>
        Public Sub New(ByVal value As Date)
            m_year = CType(value.Year, Short)
            m_month = CType(value.Month, Short)
            m_dayOfWeek = CType(value.DayOfWeek, Short)
            m_day = CType(value.Day, Short)
            m_hour = CType(value.Hour, Short)
            m_minute = CType(value.Minute, Short)
            m_second = CType(value.Second, Short)
            m_milliseconds = CType(value.Millisecond, Short)
        End Sub
    End Structure


        Private Const SND_ASYNC As Integer = 1 ' Don't use. This option is unsupported.'
        Public Const SND_SYNC As Integer = 0

        ''' <summary>
        ''' With SND_FILENAME the first argument is a file path. Because SND_SYNC is 0, each
        ''' PlaySound call returns only when its sound ends, so the files below play one after
        ''' another.
        ''' </summary>
        Private Const SND_FILENAME As Integer = &H20000
        <DllImport("COREDLL.dll", EntryPoint:="PlaySound", SetLastError:=True)> _
        Public Shared Function PlaySoundwav(ByVal szSound As String, ByVal hMod As IntPtr, ByVal flags As Integer) As Integer 'plays a wav file 
        End Function

        ''' <summary>
        ''' D0 to D4 take the values 0 to 4 and PwrDeviceMaximum is 5. Only D2 is used here.
        ''' </summary>
        Private Enum PowerState As Integer
            PwrDeviceUnspecified = -1
            D0 = 0
            D1
            D2
            D3
            D4
            PwrDeviceMaximum
        End Enum

        ''' <summary>
        ''' The handle returned by SetPowerRequirement is what ReleasePowerRequirement needs to drop
        ''' the requirement.
        ''' </summary>
        Private Declare Function SetPowerRequirement Lib "coredll.dll" (ByVal pvDevice As String, ByVal DeviceState As PowerState, ByVal DeviceFlags As Integer, ByVal pvSystemState As IntPtr, ByVal StateFlags As Integer) As IntPtr
        Private Declare Function ReleasePowerRequirement Lib "coredll.dll" (ByVal handle As IntPtr) As Integer

        ''' <summary>
        ''' Shared by Activate and Release. Zero means no requirement is held.
        ''' </summary>
        Dim handle As IntPtr

        ''' <summary>
        ''' Asks that the WAV1: device be kept at power state D2 while the sounds play. Pair each
        ''' call with Release, because a second call overwrites the handle.
        ''' </summary>
        Public Sub Activate()
            handle = SetPowerRequirement("WAV1:", PowerState.D2, 1, IntPtr.Zero, 0)
        End Sub

        ''' <summary>
        ''' A zero handle returns at once, so calling Release twice, or after SetPowerRequirement
        ''' returned zero, does nothing.
        ''' </summary>
        Public Sub Release()
            If handle = IntPtr.Zero Then
                Return
            End If

            ReleasePowerRequirement(handle)
            handle = IntPtr.Zero
        End Sub


    ''' <summary>
    ''' Only UnattendedMode is used: flags 1 on entry to Load and 0 just before exit.
    ''' </summary>
    Public Enum PowerMode As Integer
        ReevaluateState = 1
        PowerChange = 2
        UnattendedMode = 3
        SuspendKeyOrPwrButtonPressed = 4
        SuspendKeyReleased = 5
        AppButtonPressed = 6
End Enum

    <DllImport("CoreDll.dll")> _
    Public Shared Function PowerPolicyNotify(ByVal powerMode As PowerMode, ByVal flags As Integer) As Integer
    End Function


    ' Run the application at a particular time.
    <DllImport("coredll")> _
           Protected Shared Function CeRunAppAtTime(ByVal pwszAppName As String, ByRef lpTime As SystemTime) As Boolean
    End Function


    ''' <summary>
    ''' The form is only a host. Load does all the work and ends with Application.Exit.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(Form1)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Turned on before any sound plays and turned off only after the next wake-up is
        ' scheduled.
        PowerPolicyNotify(PowerMode.UnattendedMode, 1)
        Activate()
        ' Opened writable because the next chime time is stored back under "Chime".
        Dim chime As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        ' When Status is "0", nothing is played and nothing is scheduled, so no further automatic
        ' launch comes from this run.
        If Not (chime.GetValue("Status") = "0") Then


            ' Holds the time this run should announce, written by the SetValue calls of the run
            ' before.
            Dim ChimeTime As Date = CDate(chime.GetValue("Chime"))

            Dim strHours As String 'Will contain the hrs of time
            strHours = ""
            Dim AMPM As String = ""

            'Declare scheduling variables:
            Dim count As Integer
            Dim ChimeMinutes As Integer
            ' Turns 24-hour time into 12-hour form. Hour 0 gives 12 AM, 12 gives 12 PM, 17 gives 5
            ' PM and 9 gives 9 AM.
            If ChimeTime.Hour = 0 Then
                strHours = 12
                AMPM = "AM"
            ElseIf ChimeTime.Hour = 12 Then
                strHours = ChimeTime.Hour
                AMPM = "PM"
            ElseIf ChimeTime.Hour > 12 Then
                strHours = ChimeTime.Hour - 12
                AMPM = "PM"
            Else
                strHours = ChimeTime.Hour
                AMPM = "AM"
            End If

            ' Files come from the subfolder named by "dir". At 5:07 PM with intro "1", the order
            ' is thetime.wav, 5.wav, 0.wav, 7.wav, PM.wav.
            If chime.GetValue("intro") = "1" Then
                PlaySoundwav(("\Storage Card\Program Files\TalkingClock\Sounds\" & chime.GetValue("dir") & "\" & "thetime.wav"), IntPtr.Zero, SND_FILENAME)
            End If
            PlaySoundwav(("\Storage Card\Program Files\TalkingClock\Sounds\" & chime.GetValue("dir") & "\" & strHours & ".wav"), IntPtr.Zero, SND_FILENAME)

            ' At minute zero no minute file plays, so the hour is followed straight by AM or PM.
            If ChimeTime.Minute <> "00" Then
                If ChimeTime.Minute < 10 Then
                    PlaySoundwav(("\Storage Card\Program Files\TalkingClock\Sounds\" & chime.GetValue("dir") & "\" & "0" & ".wav"), IntPtr.Zero, SND_FILENAME)
                End If
                PlaySoundwav(("\Storage Card\Program Files\TalkingClock\Sounds\" & chime.GetValue("dir") & "\" & ChimeTime.Minute & ".wav"), IntPtr.Zero, SND_FILENAME)
            End If
            PlaySoundwav(("\Storage Card\Program Files\TalkingClock\Sounds\" & chime.GetValue("dir") & "\" & AMPM & ".wav"), IntPtr.Zero, SND_FILENAME)
            Dim WakeTime As SystemTime
            ' Schedule 1 limits chimes to the Start to End window. Otherwise the Else branch below
            ' chimes every Interval all day.
            If chime.GetValue("Schedule") = 1 Then
                ' When Start is before End, the window lies within one day. The Else branch
                ' handles a window that crosses midnight.
                If TimeValue(chime.GetValue("Start")) < TimeValue(chime.GetValue("End")) Then
                    If TimeValue(Now).ToString >= TimeValue(chime.GetValue("Start")) And TimeValue(Now).ToString <= TimeValue(chime.GetValue("End")) Then
                        count = 1 'count = the current known increment (we started with 1)
                        ' Finds the smallest count for which the top of the hour plus Interval
                        ' times count minutes is not earlier than now. At 14:37:20 with Interval
                        ' 15, count 1 gives 14:15, count 2 gives 14:30 and count 3 gives 14:45,
                        ' which ends the loop. Interval must be positive, or the loop never ends.
                        Do
                            Dim firstTime As DateTime = Now
                            Dim secondTime As DateTime = Now.AddMinutes(chime.GetValue("Interval") * count - Now.Minute)
                            Dim result As Integer = firstTime.CompareTo(secondTime.AddSeconds(0 - Now.Second))
                            If result <= 0 Then
                                Exit Do
                            End If
                            count = count + 1
                        Loop
                        ' The slot is computed again from a fresh Now. It is stored so the next
                        ' run announces it, and the same time is passed as the wake-up.
                        chime.SetValue("Chime", Now.AddMinutes(chime.GetValue("Interval") * count - Now.Minute).AddSeconds(0 - Now.Second))
                        WakeTime = New SystemTime(Now.AddMinutes(chime.GetValue("Interval") * count - Now.Minute).AddSeconds(0 - Now.Second))
                        CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", WakeTime)
                    ElseIf TimeValue(Now).ToString <= TimeValue(chime.GetValue("Start")) And TimeValue(Now).ToString < TimeValue(chime.GetValue("End")) Then

                        Dim span As New TimeSpan(0)
                        Dim DateStart As Date = CDate(chime.GetValue("Start"))
                        span = TimeValue(DateStart) - TimeValue(System.DateTime.Now)
                        WakeTime = New SystemTime(Now.AddMinutes(span.TotalMinutes))
                        chime.SetValue("Chime", Now.AddMinutes(span.TotalMinutes))
                        CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", WakeTime)
                    ElseIf TimeValue(Now).ToString > TimeValue(chime.GetValue("Start")) And TimeValue(Now).ToString >= TimeValue(chime.GetValue("End")) Then 'Start = Start and end = next day
                        Dim span As New TimeSpan(0)
                        span = Date.Now.Date.AddDays(1) - System.DateTime.Now
                        WakeTime = New SystemTime(Now.Add(span).AddHours(TimeValue(chime.GetValue("Start")).Hour).AddMinutes(TimeValue(chime.GetValue("Start")).Minute))
                        chime.SetValue("Chime", Now.Add(span).AddHours(TimeValue(chime.GetValue("Start")).Hour).AddMinutes(TimeValue(chime.GetValue("Start")).Minute))
                        CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", WakeTime)
                    End If
                Else
                    ' For a window crossing midnight, such as 22:00 to 06:00, three cases follow:
                    ' after Start, the next grid slot; before both Start and End, the next slot
                    ' found by remainder arithmetic; between End and Start, Start today.
                    If TimeValue(Now).ToString >= TimeValue(chime.GetValue("Start")) And TimeValue(Now).ToString > TimeValue(chime.GetValue("End")) Then
                        count = 1 'count = the current known increment (we started with 1)
                        Do
                            Dim firstTime As DateTime = Now
                            Dim secondTime As DateTime = Now.AddMinutes(chime.GetValue("Interval") * count - Now.Minute)
                            Dim result As Integer = firstTime.CompareTo(secondTime.AddSeconds(0 - Now.Second))
                            If result <= 0 Then
                                Exit Do
                            End If
                            count = count + 1
                        Loop
                        chime.SetValue("Chime", Now.AddMinutes(chime.GetValue("Interval") * count - Now.Minute).AddSeconds(0 - Now.Second))
                        WakeTime = New SystemTime(Now.AddMinutes(chime.GetValue("Interval") * count - Now.Minute).AddSeconds(0 - Now.Second))
                        CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", WakeTime)
                    ElseIf TimeValue(Now).ToString < TimeValue(chime.GetValue("Start")) And TimeValue(Now).ToString < TimeValue(chime.GetValue("End")) Then

                        ' secondsneeded together with ChimeMinutes - 1 brings the wake-up forward
                        ' to a whole minute on the Interval grid.
                        Dim timeNow As DateTime = Date.Now
                        Dim secondsneeded As Integer
                        If timeNow.Second = 0 Then
                            ' A whole minute: one minute is left out of ChimeMinutes below.
                            secondsneeded = 60
                        Else
                            secondsneeded = 60 - timeNow.Second
                        End If
                        ' With Interval 60 the next chime is the top of the hour, so minute 17
                        ' gives 43.
                        If chime.GetValue("Interval") = "60" Then
                            ChimeMinutes = 60 - timeNow.Minute
                        Else
                            ' ChimeMinutes is the remainder of the minute on the Interval grid. At
                            ' minute 17 with Interval 15, the whole part of 17/15 is 1, so this
                            ' gives 2; at minutes 0 to 14 the whole part is 0.
                            ChimeMinutes = timeNow.Minute - chime.GetValue("Interval") * (timeNow.Minute / chime.GetValue("Interval")).ToString.Split("."c)(0)
                            ' A remainder of 0 means the current minute is already on the grid, so
                            ' the next chime is a full Interval ahead.
                            If ChimeMinutes = "0" Then
                                ChimeMinutes = chime.GetValue("Interval")
                            Else
                                ChimeMinutes = chime.GetValue("Interval") - ChimeMinutes
                            End If
                        End If
                        ' At 02:17:42 with Interval 15, ChimeMinutes is 13 and secondsneeded is
                        ' 18, so the next chime is 02:17:42 plus 12 minutes and 18 seconds, which
                        ' is 02:30:00.
                        chime.SetValue("Chime", timeNow.AddMinutes(ChimeMinutes - 1).AddSeconds(secondsneeded))
                        WakeTime = New SystemTime(timeNow.AddMinutes(ChimeMinutes - 1).AddSeconds(secondsneeded))
                        CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", WakeTime)

                    ElseIf TimeValue(Now).ToString < TimeValue(chime.GetValue("Start")) And TimeValue(Now).ToString >= TimeValue(chime.GetValue("End")) Then 'Start = Start and end = next day
                        ' Same as the before-window case above. The wake-up is Start later today.
                        Dim span As New TimeSpan(0)
                        Dim DateStart As Date = CDate(chime.GetValue("Start"))
                        span = TimeValue(DateStart) - TimeValue(System.DateTime.Now)
                        WakeTime = New SystemTime(Now.AddMinutes(span.TotalMinutes))
                        chime.SetValue("Chime", Now.AddMinutes(span.TotalMinutes))

                        CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", WakeTime)

                    End If
                End If
            Else
                ' Without a schedule, the same loop as above always picks the next Interval slot
                ' after the top of the hour.
                count = 1 'count = the current known increment (we started with 1)
                Do
                    Dim firstTime As DateTime = Now
                    Dim secondTime As DateTime = Now.AddMinutes(chime.GetValue("Interval") * count - Now.Minute)
                    Dim result As Integer = firstTime.CompareTo(secondTime.AddSeconds(0 - Now.Second))
                    If result <= 0 Then
                        Exit Do
                    End If
                    count = count + 1
                Loop
                chime.SetValue("Chime", Now.AddMinutes(chime.GetValue("Interval") * count - Now.Minute).AddSeconds(0 - Now.Second))
                WakeTime = New SystemTime(Now.AddMinutes(chime.GetValue("Interval") * count - Now.Minute).AddSeconds(0 - Now.Second))
                CeRunAppAtTime("\Program Files\TalkingClock\SayTime.exe", WakeTime)
            End If
        End If
        ' The key is closed only after the last SetValue. Power is then handed back in the reverse
        ' order of setup, and the app exits until CeRunAppAtTime starts it again.
        chime.Close()
        Release()
        PowerPolicyNotify(PowerMode.UnattendedMode, 0)
        Application.Exit()
    End Sub
End Class
