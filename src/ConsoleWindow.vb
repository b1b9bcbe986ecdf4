Partial Module Program

    Private Sub BringConsoleToFront()
        ' Gives the foreground to the window that hosts this process's console.
        SetForegroundWindow(GetConsoleWindow())
    End Sub

End Module
