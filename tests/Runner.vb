' Starts postengine as the README does, with the Windows stand-ins and standard input closed.
Public Module Runner

    Public Const NetioOn As String = "N4Ig8grgLgDtDOIBcBtUBJAIsgjAGhAEEBjKASwHsA7XAXwF1ag=" ' {"Outputs":[{"ID":1,"Action":1}]}
    Public Const RelayOn As String = "PQJwpgNghgnsAMB+ALgVxAOwLwHsNA==" ' /relay/0?turn=on

    ''' <summary>
    ''' Runs a program from the test output folder under dotnet, with its input and output piped.
    ''' </summary>
    Public Function Start(program As String, args As IEnumerable(Of String)) As Process
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, program))
        For Each arg As String In args
            info.ArgumentList.Add(arg)
        Next
        ' The Linux loader searches this folder for native libraries, so the Windows calls find
        ' them there.
        info.Environment("LD_LIBRARY_PATH") = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../stubs/win32"))
        Dim started As Process = Process.Start(info)
        ' Closed input makes any console read end at once instead of blocking.
        started.StandardInput.Close()
        Return started
    End Function

    Public Function Run(ParamArray args As String()) As String
        Using program As Process = Start("postengine.dll", args)
            ' Reading to the end before waiting keeps a full pipe from stalling the exit; failing
            ' runs too must exit with 0.
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Assert.Equal(0, program.ExitCode)
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Port 0 lets the system pick a free port, which is left unbound once the listener stops.
    ''' </summary>
    Public Function FreePort() As String
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port.ToString()
        listener.Stop()
    End Function

End Module

' The device stand-in on a free port of 127.0.0.1, for one test.
Public Class Device
    Implements IDisposable

    Public ReadOnly Port As String = FreePort()
    Private ReadOnly Server As Process

    Public Sub New(app As String, ParamArray login As String())
        Server = Start("Devices.dll", {app, Port}.Concat(login))
        ' Waits for the line the server prints once it listens, so no post comes too early.
        Server.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.Dispose()
    End Sub

End Class
