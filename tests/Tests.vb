''' <summary>
''' Runs postengine as a child process through Runner and checks only the text it prints, with every
''' run expected to exit with 0. Posting tests first start a Device on a free port, pass that port
''' on and dispose it afterwards. Arguments are positional: app, IP, port, username, password, audio
''' flag, audio file, an eighth that is true only where the detailed view is expected, payload,
''' ping-test flag and ping timeout in milliseconds.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub FirstBootExitsAtOnce()
        ' FIRSTBOOT alone makes postengine print nothing and end.
        Assert.Equal("", Run("FIRSTBOOT"))
    End Sub

    <Theory>
    <InlineData()>
    <InlineData("NETIO", "127.0.0.1", "80")>
    Public Sub MissingArgumentsShowTheErrorAndEnd(ParamArray args As String())
        ' No arguments and only three both end in the index error, printed after ❗ rather than
        ' thrown, since Run demands exit code 0.
        Assert.Equal("❗ Index was outside the bounds of the array." & vbLf, Run(args))
    End Sub

    <Fact>
    Public Sub PingTimeoutThatIsNoNumberShowsTheError()
        ' abc is the eleventh argument, the ping timeout, and its failed Integer conversion is
        ' reported the same way.
        Dim output As String = Run("NETIO", "127.0.0.1", "", "", "", "", "", "", NetioOn, "true", "abc")
        Assert.Equal("❗ Conversion from string ""abc"" to type 'Integer' is not valid." & vbLf, output)
    End Sub

End Class

Public Class PostTests

    <Fact>
    Public Sub NetioPostSwitchesTheOutput()
        Using device As New Device("NETIO", "admin", "pw")
            Dim output As String = Run("NETIO", "127.0.0.1", device.Port, "admin", "pw", "", "", "", NetioOn, "true", "1000")
            Assert.Contains($"🌐 http://127.0.0.1:{device.Port}/netio.json", output)
            Assert.Contains("✅ NETIO POST [OK]", output)
            ' Output 1 is on after the post, while output 2 keeps its initial 0 in the device's
            ' printed answer.
            Assert.Contains("{""ID"":1,""State"":1},{""ID"":2,""State"":0}", output)
        End Using
    End Sub

    <Theory>
    <InlineData("", "")>
    <InlineData("admin", "p#w/1")>
    Public Sub ShellyPostSwitchesTheRelay(username As String, password As String)
        ' Empty credentials are filtered out so the device asks for no login; the second case
        ' needs # and / to reach the exact Basic header the device compares.
        Using device As New Device("SHELLY", {username, password}.Where(Function(s) s <> "").ToArray())
            Dim output As String = Run("SHELLY", "127.0.0.1", device.Port, username, password, "", "", "", RelayOn, "true", "1000")
            Assert.Contains("✅ SHELLY POST [OK]", output)
            Assert.Contains("{""ison"":true}", output)
        End Using
    End Sub

    ''' <summary>
    ''' POWERSTRIP is neither known name, so postengine prints an empty address after 🌐 and a POST
    ''' ERROR; every case must still end with the completion line.
    ''' </summary>
    <Theory>
    <InlineData("NETIO", "wrong", True, "❗ NETIO POST Unauthorized", "401 Unauthorized")>
    <InlineData("SHELLY", "pw", False, "❗ SHELLY POST One or more errors occurred. (Connection refused", "//" & vbLf & vbLf & "\\")>
    <InlineData("POWERSTRIP", "pw", True, "❗ POWERSTRIP POST ERROR", "🌐 " & vbLf)>
    Public Sub FailureIsReportedInRed(app As String, password As String, listening As Boolean, message As String, answer As String)
        Using device As New Device(app, "admin", "pw")
            Dim payload As String = If(app = "SHELLY", RelayOn, NetioOn)
            ' With listening False the port is a fresh free one where nothing listens, so the
            ' connection is refused.
            Dim output As String = Run(app, "127.0.0.1", If(listening, device.Port, FreePort()), "admin", password, "", "", "", payload, "true", "1000")
            Assert.Contains(message, output)
            Assert.Contains(answer, output)
            Assert.EndsWith("☑️ PROCESS COMPLETED ... CLOSE WINDOW" & vbLf, output)
        End Using
    End Sub

    <Fact>
    Public Sub DebugViewShowsTheDetails()
        Dim output As String = Run("NETIO", "127.0.0.1", "", "admin", "", "true", "default", "true", "CcN4PwBINQRA", "true", "1000")
        Assert.StartsWith("NETIO" & vbLf & "──────────────────" & vbLf & "//////////////////" & vbLf & "© GARTEVO.COM" & vbLf, output)
        Assert.Contains("IP        : 127.0.0.1" & vbLf & "PORT      : 80" & vbLf & "USERNAME  : [admin]" & vbLf & "PASSWORD  : []" & vbLf &
                        "PAYLOAD   : äöü €" & vbLf & "AUDIO     : true" & vbLf & "AUDIOFILE : default" & vbLf & "PING TEST : true<1000ms", output)
    End Sub

    <Theory>
    <InlineData("true")>
    <InlineData("false")>
    Public Sub FailedPingAbortsOnlyWithTheFlag(pingTest As String)
        ' An empty IP makes the ping fail; only with the flag true does the run stop before
        ' posting.
        Dim output As String = Run("NETIO", "", "", "", "", "", "", "", NetioOn, pingTest, "1000")
        Assert.Contains("❗ Ping Error", output)
        Assert.Equal(pingTest = "true", output.Contains("❌ [PREVENTION PING TEST] PROCESS ABORTED"))
        Assert.Equal(pingTest <> "true", output.Contains("❗ NETIO POST"))
    End Sub

End Class

Public Class AudioTests

    Private Shared Function PostWithAudio(audio As String, file As String) As String
        Using device As New Device("SHELLY")
            Return Run("SHELLY", "127.0.0.1", device.Port, "", "", audio, file, "", RelayOn, "true", "1000")
        End Using
    End Function

    <Fact>
    Public Sub WaveFilePlaysToItsEnd()
        ' One second of 440 Hz: 8000 samples at 8000 per second, at half amplitude.
        Dim file As String = Path.Combine(Path.GetTempPath(), "postengine-tone.wav")
        Using writer As New WaveFileWriter(file, New WaveFormat(8000, 16, 1))
            For i As Integer = 0 To 7999
                writer.WriteSample(CSng(Math.Sin(i * 2 * Math.PI * 440 / 8000) / 2))
            Next
        End Using
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim output As String = PostWithAudio("true", file)
        ' A run of at least 1000 ms shows postengine waits for playback to end before completing.
        Assert.True(clock.ElapsedMilliseconds >= 1000)
        Assert.Contains($"🎵 PLAY-AUDIO: {file}" & vbLf & vbLf & "──────────────────" & vbLf & "☑️ PROCESS COMPLETED", output)
    End Sub

    <Fact>
    Public Sub DefaultFindsTheShippedFile()
        ' The name matches regardless of case and is echoed as DEFAULT; an Audio Error is
        ' expected, not the missing-file message.
        Dim output As String = PostWithAudio("true", "DeFault")
        Assert.Contains("🎵 PLAY-AUDIO: DEFAULT" & vbLf & vbLf & "❗ Audio Error", output)
    End Sub

    <Fact>
    Public Sub MissingFileIsReportedAndTheRunGoesOn()
        Dim output As String = PostWithAudio("true", "/nonexistent/sound.wav")
        Assert.Contains("❗ Audio file [/nonexistent/sound.wav] not available", output)
        Assert.Contains("☑️ PROCESS COMPLETED", output)
    End Sub

    ''' <summary>
    ''' An empty file name, or the flag spelled True, gives no audio line at all.
    ''' </summary>
    <Theory>
    <InlineData("true", "")>
    <InlineData("True", "default")>
    Public Sub NoSoundWithoutNameOrFlag(audio As String, file As String)
        Dim output As String = PostWithAudio(audio, file)
        Assert.Contains("✅ SHELLY POST [OK]", output)
        Assert.DoesNotContain("Audio", output)
        Assert.DoesNotContain("AUDIO", output)
    End Sub

End Class
