' Runs a console tool that reads its whole configuration from positional command-line arguments,
' pings the target host, then sends an HTTP POST to one of two device APIs chosen by the
' application name, and reports the result in colored console text. Main drives every step.
' tryCatchInputArguments fills the shared module fields, PingToIP decides whether to go on, and
' the chosen send function writes the request URL into myURL and the response body into
' ResponseMessage for Main to print. These module fields are the only link between the steps, so
' argument parsing must run before anything reads them. On success an optional sound plays; on
' failure the console is restored, beeps and waits for Enter.
Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Http
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports LZStringCSharp

Partial Module Program

    ''' <summary>
    ''' Show-command values for ShowWindow; SW_RESTORE returns a minimized or maximized console to
    ''' its normal size before the program waits for input.
    ''' </summary>
    Private Const SW_MINIMIZE As Integer = 6
    Private Const SW_SHOWMAXIMIZED As Integer = 2
    Private Const SW_RESTORE As Integer = 9

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Int32) As Boolean
    End Function

    ''' <summary>
    ''' Returns the handle of the console window attached to this process, which ShowWindow then
    ''' restores.
    ''' </summary>
    <DllImport("kernel32.dll", ExactSpelling:=True)>
    Private Function GetConsoleWindow() As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Run settings are kept as the raw argument strings; flags are compared with the exact
    ''' lowercase literal "true", so "True" or "1" counts as off.
    ''' </summary>
    Public myAppName As String
    Public myIP As String
    Public myPort As String
    Public myUsername As String
    Public myPassword As String
    Public myAudio As String
    Public myAudioFile As String
    Public myPayload As String
    Public myDebug As String
    Public myPingTest As String
    Public myPingTimeout As String
    ''' <summary>
    ''' Set by the send functions and printed by SetAPI after the POST; it stays Nothing when the
    ''' application name matches neither device.
    ''' </summary>
    Public myURL As String

    ''' <summary>
    ''' Untyped, so it holds the String array from GetCommandLineArgs, whose index 0 is the program
    ''' path; user arguments start at index 1.
    ''' </summary>
    Public INPUT_ARGS

    ''' <summary>
    ''' Body of the last HTTP response, filled only when a response actually arrives, and printed in
    ''' both outcome branches of Main.
    ''' </summary>
    Public ResponseMessage As String

    Sub Main()
        Try

            ' With no arguments at all, index 1 throws, and the Catch below shows that message and
            ' waits; a first argument of "FIRSTBOOT" exits silently before any console setup.
            If Environment.GetCommandLineArgs()(1) = "FIRSTBOOT" Then Exit Sub
            '------------------------------------------------------------------

            Console.OutputEncoding = System.Text.Encoding.UTF8
            ' This title is already in place if parsing fails; it is replaced with one that
            ' includes the application name once the arguments are read.
            Console.Title = "GARTEVO - HTTP PAYLOAD POST ENGINE"

            ' INPUT_ARGS must be filled before tryCatchInputArguments, which reads it only by
            ' position.
            INPUT_ARGS = System.Environment.GetCommandLineArgs()
            tryCatchInputArguments()

            Console.Title = myAppName & " | GARTEVO - HTTP PAYLOAD POST ENGINE"

            Console.BackgroundColor = ConsoleColor.Black
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine(myAppName)
            Console.WriteLine("──────────────────")
            Console.ForegroundColor = ConsoleColor.DarkGray
            Console.WriteLine("//////////////////")
            Console.ForegroundColor = ConsoleColor.Cyan
            Console.WriteLine("© GARTEVO.COM")
            Console.ForegroundColor = ConsoleColor.DarkGray
            Console.WriteLine("  V" & System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString())
            Console.WriteLine("──────────────────")

            ' Debug output lists every parsed setting; credentials go through SetUserDetails so
            ' their values appear in brackets, which makes empty ones visible.
            If myDebug = "true" Then

                Console.ForegroundColor = ConsoleColor.White
                SetConnectionDetails("IP        ", myIP)
                SetConnectionDetails("PORT      ", myPort)
                SetUserDetails("USERNAME  ", myUsername)
                SetUserDetails("PASSWORD  ", myPassword)

                SetConnectionDetails("PAYLOAD   ", myPayload)

                SetConnectionDetails("AUDIO     ", myAudio)
                SetConnectionDetails("AUDIOFILE ", myAudioFile)

                ' Prints the flag and timeout together, for example "true<500ms", since the
                ' timeout is in milliseconds.
                SetConnectionDetails("PING TEST ", myPingTest & "<" & myPingTimeout & "ms")

                Console.ForegroundColor = ConsoleColor.DarkGray
                Console.WriteLine("──────────────────")
                Console.WriteLine("")
                Console.ForegroundColor = ConsoleColor.DarkGray

            End If


            ' The ping always runs, even when the ping test flag is off; the flag only decides
            ' whether a failed ping stops the run.
            Dim returnpingValue As Boolean = PingToIP(myIP, myPingTimeout)

            If returnpingValue = False Then

                ' With the test on, a failed ping ends the run before any POST: the window is
                ' restored, beeps and waits for Enter; otherwise a warning is shown and the POST
                ' goes ahead.
                If myPingTest = "true" Then

                    Console.WriteLine("❌ [PREVENTION PING TEST] PROCESS ABORTED > CLOSE WINDOW")
                    ShowWindow(GetConsoleWindow(), SW_RESTORE)
                    BringConsoleToFront()
                    Console.Beep()
                    Console.ReadLine()
                    Exit Sub

                Else

                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine("〰️ TRY IT ANYWAY...")

                End If

            End If

            ' "ERROR" remains when the application name matches neither case, so the failure
            ' branch prints "POST ERROR".
            Dim ReturnString As String = "ERROR"

            ' Name matching is exact and case-sensitive.
            If myAppName = "NETIO" Then
                ReturnString = NetioSendHttpPost(myIP, myPayload, myUsername, myPassword, myPort)
            End If

            If myAppName = "SHELLY" Then
                ReturnString = ShellySendHttpPost(myIP, myPayload, myUsername, myPassword, myPort)
            End If

            ' Runs after the send because the send functions are what set myURL.
            Call SetAPI(myURL)

            ' Only the literal "OK" from a send function counts as success; any other string is a
            ' status line or an exception message.
            If ReturnString = "OK" Then

                Console.ForegroundColor = ConsoleColor.Green
                Console.WriteLine("✅ " & myAppName & " POST [" & ReturnString & "]")
                Console.ForegroundColor = ConsoleColor.Gray
                Console.WriteLine("//")
                Console.ForegroundColor = ConsoleColor.DarkGray
                Console.WriteLine(ResponseMessage)
                Console.ForegroundColor = ConsoleColor.Gray
                Console.WriteLine("\\")

                ' Audio plays only after a successful POST.
                If myAudio = "true" Then

                    playAudio(myAudioFile)

                End If

            Else

                ' Failure restores and raises the window and waits for Enter, so the status and
                ' response body stay readable.
                ShowWindow(GetConsoleWindow(), SW_RESTORE)
                BringConsoleToFront()
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine("❗ " & myAppName & " POST " & ReturnString)
                Console.ForegroundColor = ConsoleColor.Gray
                Console.WriteLine("//")
                Console.ForegroundColor = ConsoleColor.DarkGray
                Console.WriteLine(ResponseMessage)
                Console.ForegroundColor = ConsoleColor.Gray
                Console.WriteLine("\\")
                Console.Beep()
                Console.ReadLine()

            End If

            Console.WriteLine("")
            Console.ForegroundColor = ConsoleColor.DarkGray
            Console.WriteLine("──────────────────")
            Console.WriteLine("☑️ PROCESS COMPLETED ... CLOSE WINDOW")

            ' In debug mode the window also waits at the end, even after success.
            If myDebug = "true" Then
                ShowWindow(GetConsoleWindow(), SW_RESTORE)
                BringConsoleToFront()
                Console.ReadLine()
            End If

        Catch ex As Exception
            ' Catches the argument errors that tryCatchInputArguments rethrows and the audio
            ' errors from playAudio, then waits so the message can be read.
            ShowWindow(GetConsoleWindow(), SW_RESTORE)
            BringConsoleToFront()
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("❗ " & ex.Message)
            Console.Beep()
            Console.ReadLine()
            Exit Sub

        End Try
    End Sub

    Private Sub SetAPI(ByVal typeValue As String)

        Console.ForegroundColor = ConsoleColor.Cyan

        Console.Write("🌐 ")

        Console.ForegroundColor = ConsoleColor.Cyan
        Console.Write(typeValue)
        Console.WriteLine()
        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' Writes one "label : value" line, with the value in white.
    ''' </summary>
    Private Sub SetConnectionDetails(ByVal typeInfo As String, ByVal typeValue As String)

        Console.ForegroundColor = ConsoleColor.Gray
        Console.Write(typeInfo)
        Console.ForegroundColor = ConsoleColor.DarkGray
        Console.Write(": ")
        Console.ForegroundColor = ConsoleColor.White
        Console.Write(typeValue)
        Console.WriteLine()
    End Sub

    ''' <summary>
    ''' Same layout as SetConnectionDetails, but the value is wrapped in brackets so an empty
    ''' username or password still shows as "[]".
    ''' </summary>
    Private Sub SetUserDetails(ByVal userInfo As String, ByVal userDetail As String)

        Console.ForegroundColor = ConsoleColor.Gray
        Console.Write(userInfo)
        Console.ForegroundColor = ConsoleColor.DarkGray
        Console.Write(": ")
        Console.Write("[")
        Console.ForegroundColor = ConsoleColor.White
        Console.Write(userDetail)
        Console.ForegroundColor = ConsoleColor.DarkGray
        Console.Write("]")
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' Timeout is in milliseconds. Returns True only for IPStatus.Success; an unsuccessful status
    ''' or an exception from Send, such as an unresolvable host, returns False. The Ping object is
    ''' disposed on every path.
    ''' </summary>
    Private Function PingToIP(ByVal myIP As String,
                              ByVal myTimeout As Integer) As Boolean

        Dim ping As New Ping()
        Try

            Dim reply As PingReply = ping.Send(myIP, myTimeout)
            If reply.Status = IPStatus.Success Then

                Console.ForegroundColor = ConsoleColor.Green
                Console.WriteLine("✅ Ping [" & myIP & "] Status ... " & reply.RoundtripTime & " ms")
                Console.WriteLine("")

                ping.Dispose()

                Return True

            Else

                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine("❗ Ping Error [" & myIP & "] Status ... " & reply.Status.ToString)
                Console.WriteLine("")

                ping.Dispose()

                Return False

            End If

        Catch ex As Exception

            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("❗ Ping Error " & ex.Message)
            ping.Dispose()
            Return False

        End Try

    End Function

    Private Sub overrideMode()

        myAppName = "SHELLY"

        myIP = "172.16.2.234"
        myPort = "80"
        myUsername = ""
        myPassword = ""

        myAudio = "true"
        myAudioFile = "d:\test.wav"

        myDebug = "true"
        myPayload = "/color/0?turn=on&red=0&green=0&blue=255&white=1"
        myPayload = "/settings"
        myPayload = "/color/0?turn=off&red=0&green=0&blue=255&white=1"

        myPingTest = "true"
        myPingTimeout = 3

    End Sub

    ''' <summary>
    ''' Arguments are positional: 1 app name, 2 host, 3 port, 4 username, 5 password, 6 audio flag,
    ''' 7 audio file, 8 debug flag, 9 payload compressed with LZString and Base64 encoded, 10 ping
    ''' test flag, 11 ping timeout. Fewer arguments, bad payload data or a non-numeric timeout throw
    ''' here.
    ''' </summary>
    Private Sub tryCatchInputArguments()
        Try

            myAppName = INPUT_ARGS(1)

            'APPNAME _____________________________
            myIP = INPUT_ARGS(2)

            'IP __________________________________
            myPort = INPUT_ARGS(3)

            ' An empty third argument falls back to port 80.
            If myPort = "" Then myPort = "80"

            'PORT ________________________________
            myUsername = INPUT_ARGS(4)

            'USERNAME ____________________________
            myPassword = INPUT_ARGS(5)

            'PASSWORD ____________________________
            myAudio = INPUT_ARGS(6)

            'AUDIO (TRUE/FALSE) FOR PLAY AUDIO ___
            myAudioFile = INPUT_ARGS(7)

            'AUDIOFILE ___________________________
            myDebug = INPUT_ARGS(8)

            'DEBUG _______________________________
            myPayload = LZString.DecompressFromBase64(INPUT_ARGS(9))
            'PAYLOAD BASE64 ______________________
            myPingTest = INPUT_ARGS(10)
            'PING TEST ___________________________
            myPingTimeout = CInt(INPUT_ARGS(11))

        Catch ex As Exception
            ' Rethrown as a plain Exception carrying only the message, which Main's Catch prints;
            ' the original type and stack trace are lost.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Private Function NetioSendHttpPost(ByVal ip As String,
                                ByVal payload As String,
                                ByVal username As String,
                                ByVal password As String,
                                ByVal port As String) As String
        Try

            myURL = "http://" & ip & ":" & port & "/netio.json"

            Dim authValue As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes($"{username}:{password}"))

            'HANDLING WITH POST

            Using client As New HttpClient()

                'SEND AUTHORIZATION HEADER
                client.DefaultRequestHeaders.Add("Authorization", $"Basic {authValue}")

                Dim jsonContent As New StringContent(payload, Encoding.UTF8, "application/json")

                ' .Result blocks until the call finishes; a network failure arrives wrapped in an
                ' AggregateException, and the Catch returns that wrapper's message.
                Dim response As HttpResponseMessage = client.PostAsync(myURL, jsonContent).Result

                ' The body is read before the status is checked, so ResponseMessage also holds the
                ' error body of a failed request.
                ResponseMessage = response.Content.ReadAsStringAsync().Result

                If response.IsSuccessStatusCode Then

                    Return "OK"

                Else

                    ' A non-success result returns the status code plus the response's ToString
                    ' text, which includes the status and headers.
                    Return $"{response.StatusCode} - {response}"

                End If

            End Using

        Catch ex As Exception

            Return ex.Message

        End Try

    End Function
    Private Function ShellySendHttpPost(ByVal ip As String,
                                        ByVal Payload As String,
                                        ByVal username As String,
                                        ByVal password As String,
                                        ByVal port As String) As String
        Try

            ' Credentials count as absent only when both the username and the password are empty.
            If username = "" And password = "" Then
                myURL = "http://" & ip & ":" & port & Payload
            Else
                ' Escaping keeps characters such as ':' or '@' in the credentials from breaking
                ' the host part of the URL.
                myURL = "http://" & Uri.EscapeDataString(username) & ":" & Uri.EscapeDataString(password) & "@" & ip & ":" & port & Payload
            End If

            'HANDLING WITH POST
            Using client As New HttpClient()

                ' HttpClient sends nothing from the URL's user part, so given credentials go as HTTP Basic.
                If Not (username = "" And password = "") Then client.DefaultRequestHeaders.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes($"{username}:{password}")))

                ' The same path string, for example "/settings", is also sent as the JSON body.
                Dim jsonContent As New StringContent(Payload, Encoding.UTF8, "application/json")

                Dim response As HttpResponseMessage = client.PostAsync(myURL, jsonContent).Result

                ResponseMessage = response.Content.ReadAsStringAsync().Result

                ' Same result contract as NetioSendHttpPost: "OK", a status line, or an exception
                ' message.
                If response.IsSuccessStatusCode Then

                    Return "OK"

                Else

                    Return $"{response.StatusCode} - {response}"

                End If

            End Using

        Catch ex As Exception

            Return ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Empty input does nothing. "default" in any case maps to interface.mp3 in the application
    ''' folder. A missing file shows an error and waits for Enter. Any exception is shown and then
    ''' rethrown to Main.
    ''' </summary>
    Private Sub playAudio(ByVal MP3 As String)

        Dim _AudioFile As String = MP3

        Try
            If MP3 = "" Then

                Exit Sub

            Else

                If LCase(MP3) = "default" Then _AudioFile = AppDomain.CurrentDomain.BaseDirectory & "interface.mp3"

                If IO.File.Exists(_AudioFile) = True Then

                    Console.WriteLine("")
                    Console.ForegroundColor = ConsoleColor.Green
                    If Not LCase(MP3) = "default" Then
                        Console.WriteLine("🎵 PLAY-AUDIO: " & _AudioFile)
                    End If

                    If LCase(MP3) = "default" Then
                        Console.WriteLine("🎵 PLAY-AUDIO: DEFAULT")
                    End If

                    ' AudioFileReader decodes the file and WaveOutEvent plays it; both are
                    ' disposed when playback ends.
                    Using reader As AudioFileReader = New AudioFileReader(_AudioFile)

                        Using Wo As New WaveOutEvent

                            Wo.Init(reader)
                            Wo.Play()

                            ' WaveOutEvent plays without blocking, so this 100 ms poll keeps the
                            ' reader and output alive until playback stops; leaving early would
                            ' dispose them during playback.
                            While Wo.PlaybackState = PlaybackState.Playing
                                Thread.Sleep(100)
                            End While

                        End Using

                    End Using

                Else

                    ShowWindow(GetConsoleWindow(), SW_RESTORE)
                    BringConsoleToFront()
                    Console.WriteLine("")
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("❗ Audio file [" & _AudioFile & "] not available")
                    Console.Beep()
                    Console.ReadLine()

                End If

            End If

        Catch ex As Exception

            ShowWindow(GetConsoleWindow(), SW_RESTORE)
            BringConsoleToFront()
            Console.WriteLine("")
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("❗ Audio Error " & ex.Message)
            ' Main's Catch receives only the message, prints it again and waits for Enter.
            Throw New Exception(ex.Message)

        End Try
    End Sub

End Module
