' Stand-in for the devices that postengine posts to, a NETIO power socket (JSON API) and a
' Shelly relay/light (HTTP API): serves one of them on 127.0.0.1 with its state in memory.
' Start: Devices NETIO|SHELLY <port> [username password]; with a login, a request without
' those HTTP Basic credentials gets 401.

Module Devices

    ReadOnly NetioOutputs As Integer() = {0, 0, 0, 0}
    ReadOnly ShellyChannels As New SortedDictionary(Of String, Dictionary(Of String, Object))

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{args(1)}/")
        listener.Start()
        Dim login As String = If(args.Length > 3, "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(args(2) & ":" & args(3))), Nothing)
        Console.WriteLine($"{args(0)} listening on 127.0.0.1:{args(1)}")

        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim request As HttpListenerRequest = context.Request
            Dim body As String = New IO.StreamReader(request.InputStream).ReadToEnd()
            Console.WriteLine($"{request.HttpMethod} {request.Url.PathAndQuery} {body}")

            Dim status As Integer = 200
            Dim answer As String
            Try
                If login IsNot Nothing AndAlso request.Headers("Authorization") <> login Then
                    status = 401
                    answer = "401 Unauthorized"
                ElseIf args(0) = "NETIO" Then
                    answer = Netio(request.Url.AbsolutePath, body, status)
                Else
                    answer = Shelly(request.Url.AbsolutePath, request.QueryString, status)
                End If
            Catch ex As Exception
                status = 400
                answer = ex.Message
            End Try

            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(Encoding.UTF8.GetBytes(answer))
            context.Response.Close()
        Loop
    End Sub

    ' Applies each {"ID":1-4,"Action":0 off|1 on|4 toggle} and answers every output's state.
    Function Netio(path As String, body As String, ByRef status As Integer) As String
        If path <> "/netio.json" Then status = 404 : Return "404 Not Found"
        For Each output As JsonNode In JsonNode.Parse(body)("Outputs").AsArray()
            Dim i As Integer = output("ID").GetValue(Of Integer)() - 1
            ' Only actions 0, 1 and 4 are handled here; any other, such as 2, 3 or 5, which the
            ' real device accepts as short off, short on and no change, throws and gets 400.
            Select Case output("Action").GetValue(Of Integer)()
                Case 0 : NetioOutputs(i) = 0
                Case 1 : NetioOutputs(i) = 1
                Case 4 : NetioOutputs(i) = 1 - NetioOutputs(i)
                Case Else : Throw New ArgumentException("Unknown action")
            End Select
        Next
        Return JsonSerializer.Serialize(New With {.Outputs = NetioOutputs.Select(Function(s, i) New With {.ID = i + 1, .State = s})})
    End Function

    ' /relay/N?turn=on|off|toggle and /color/N?turn=on|off&red=&green=&blue=&white= answer
    ' that channel; /settings answers them all.
    Function Shelly(path As String, query As NameValueCollection, ByRef status As Integer) As String
        ' Answers only the channels used so far, keyed relay/N or color/N, where the real device
        ' answers its whole configuration.
        If path = "/settings" Then Return JsonSerializer.Serialize(ShellyChannels)
        Dim parts As String() = path.Split("/"c)
        If parts.Length <> 3 OrElse Not {"relay", "color"}.Contains(parts(1)) OrElse Not Integer.TryParse(parts(2), Nothing) Then
            status = 404
            Return "404 Not Found"
        End If

        Dim key As String = parts(1) & "/" & parts(2)
        ' Any numeric index gets a channel here; a real device knows only its own.
        If Not ShellyChannels.ContainsKey(key) Then ShellyChannels(key) = New Dictionary(Of String, Object) From {{"ison", False}}
        Dim channel As Dictionary(Of String, Object) = ShellyChannels(key)
        Select Case query("turn")
            Case "on" : channel("ison") = True
            Case "off" : channel("ison") = False
            Case "toggle" : channel("ison") = Not CBool(channel("ison"))
        End Select
        If parts(1) = "color" Then
            For Each colour As String In {"red", "green", "blue", "white"}
                If query(colour) IsNot Nothing Then channel(colour) = CInt(query(colour))
            Next
        End If
        Return JsonSerializer.Serialize(channel)
    End Function

End Module
