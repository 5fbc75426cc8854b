' The TalkingClock tests share one registry and one clock, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the programs as the README does, and reads what the coredll stand-in prints and the
''' settings that they leave. Each run has its own HOME, so its registry is its own.
''' </summary>
Friend Module Programs

    Friend ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Friend ReadOnly Root As String = Path.GetFullPath(Path.Combine(Folder, "..", "..", "..", ".."))
    Friend ReadOnly Configuration As String = New DirectoryInfo(Folder).Parent.Name
    Friend Const Sounds As String = "/Storage Card/Program Files/TalkingClock/Sounds/"
    Friend Const Booking As String = "CeRunAppAtTime \Program Files\TalkingClock\SayTime.exe "

    ''' <summary>The lines of the settings file that the install step ships, with the given changes.</summary>
    Function Settings(ByVal ParamArray changes As String()) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        For Each value In XElement.Load(Path.Combine(Root, "install", "values.xml")).Elements("value")
            values(value.@name) = value.Value
        Next
        For i = 0 To changes.Length - 1 Step 2
            values(changes(i)) = changes(i + 1)
        Next
        Return values
    End Function

    ''' <summary>Runs the install step for the given HOME: the settings and the voice clips.</summary>
    Sub Install(ByVal home As String)
        Dim info As New ProcessStartInfo("bash", """" & Path.Combine(Root, "install", "install.sh") & """")
        info.UseShellExecute = False
        info.EnvironmentVariables("HOME") = home
        Using p = Process.Start(info)
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>
    ''' Starts program (SayTime or TimeNow) with the clock at clock ("yyyy-MM-dd HH:mm:ss", kept
    ''' there by faketime) and the given settings. Returns the stand-in's lines; settings then
    ''' holds what the program left in the registry.
    ''' </summary>
    Function Run(ByVal program As String, ByVal clock As String, ByVal settings As Dictionary(Of String, String)) As String()
        Dim home = Path.Combine(Path.GetTempPath(), "TalkingClock.Tests", Guid.NewGuid().ToString("N"))
        Dim file = Path.Combine(home, ".mono", "registry", "CurrentUser", "software", "talkingclock", "values.xml")
        Directory.CreateDirectory(home)
        Try
            Install(home)
            Dim key = XElement.Load(file)
            For Each value In settings
                key.Elements("value").First(Function(v) v.@name = value.Key).Value = value.Value
            Next
            IO.File.WriteAllText(file, key.ToString())

            Dim exe = Path.Combine(Root, program, "bin", Configuration, "net48", program & ".exe")
            Dim info As New ProcessStartInfo("faketime", "-f ""@" & clock & " x0.001"" mono """ & exe & """")
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            info.EnvironmentVariables("HOME") = home
            info.EnvironmentVariables("MONO_IOMAP") = "all"
            info.EnvironmentVariables("LD_LIBRARY_PATH") = Path.Combine(Root, "stubs", "bin")
            Dim output As String
            Using p = Process.Start(info)
                output = p.StandardOutput.ReadToEnd()
                Assert.True(p.WaitForExit(30000), program & " did not exit")
            End Using

            settings.Clear()
            For Each value In XElement.Load(file).Elements("value")
                settings(value.@name) = value.Value
            Next
            Return Calls(output)
        Finally
            Directory.Delete(home, True)
        End Try
    End Function

    ''' <summary>The stand-in's lines in output, each clip shortened to its name: "PM", "5".</summary>
    Function Calls(ByVal output As String) As String()
        Dim names = {"PlaySound", "CeRunAppAtTime", "SetPowerRequirement", "ReleasePowerRequirement", "PowerPolicyNotify"}
        Return output.Split(ControlChars.Lf).Where(Function(l) names.Contains(l.Split(" "c)(0))) _
            .Select(Function(l) If(l.StartsWith("PlaySound \Storage Card\Program Files\TalkingClock\Sounds\Default\"), _
                Path.GetFileNameWithoutExtension(l.Replace("\", "/")), l)).ToArray()
    End Function

    ''' <summary>The clips in the stand-in's lines, joined: "thetime 9 0 5 AM".</summary>
    Function Spoken(ByVal calls As String()) As String
        Return String.Join(" ", calls.Where(Function(c) Not c.Contains(" ")))
    End Function
End Module
