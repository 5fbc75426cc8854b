' On load, the form reads a voice folder name from the current user's TalkingClock registry key,
' plays a chain of WAV clips from that folder that announce the current time in 12-hour form, and
' then exits. Each clip goes through the Windows CE PlaySound import with only SND_FILENAME, so
' each one plays synchronously and the clips sound in order.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Media
Partial Public Class Form1

    <DllImport("COREDLL.dll", EntryPoint:="PlaySound", SetLastError:=True)> _
    Public Shared Function PlaySoundwav(ByVal szSound As String, ByVal hMod As IntPtr, ByVal flags As Integer) As Integer
    End Function
    Private Const SND_ASYNC As Integer = &H1
    Public Const SND_SYNC As Integer = &H0
    Private Const SND_FILENAME As Integer = &H20000

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub 

    Public Shared Sub Main()
        Application.Run(Form1)
    End Sub 

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim regkey As RegistryKey
        ' Opened writable; the key must exist, and its "dir" value names the voice subfolder used
        ' in every clip path.
        regkey = Registry.CurrentUser.OpenSubKey("Software\TalkingClock", True)
        PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & regkey.GetValue("dir") & "\" & "thetime.wav", New IntPtr(), SND_FILENAME)
        Dim hour As String
        hour = ""
        Dim period As String
        period = ""
        ' The time is read once, so the hour and the minute spoken are of the same moment even
        ' when a clip plays past a minute or an hour.
        Dim Now As Date = Date.Now
        ' Maps the 24-hour clock to 12-hour: 0 becomes 12 AM, 12 stays PM, and 13 to 23 drop 12,
        ' so 15 gives 3 PM.
        If Now.Hour = 0 Then
            hour = 12
            period = "AM"
        Else
            If Now.Hour = 12 Then
                hour = Now.Hour
                period = "PM"
            Else
                If Now.Hour > 12 Then
                    hour = Now.Hour - 12
                    period = "PM"
                Else
                    hour = Now.Hour
                    period = "AM"
                End If
            End If
        End If
        PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & regkey.GetValue("dir") & "\" & hour & ".wav", New IntPtr(), SND_FILENAME)
        ' The string "00" is compared as the number 0, so on-the-hour times skip the minutes; at
        ' 15:07, 0.wav plays before 7.wav.
        If Now.Minute <> "00" Then
            If Now.Minute < 10 Then
                PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & regkey.GetValue("dir") & "\" & "0.wav", New IntPtr(), SND_FILENAME)
            End If
            PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & regkey.GetValue("dir") & "\" & Now.Minute & ".wav", New IntPtr(), SND_FILENAME)
        End If
        ' The AM or PM clip closes the announcement.
        PlaySoundwav("\Storage Card\Program Files\TalkingClock\Sounds\" & regkey.GetValue("dir") & "\" & period & ".wav", New IntPtr(), SND_FILENAME)
        regkey.Close()
        Application.Exit()
    End Sub

End Class
