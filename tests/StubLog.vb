''' <summary>
''' The record that the native stand-ins (stubs/winmm, stubs/User32) write to.
''' </summary>
Friend Module StubLog

    Private ReadOnly LogPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "qualavio-stub-" & Process.GetCurrentProcess().Id & ".log")

    Friend Sub Clear()
        Environment.SetEnvironmentVariable("QUALAVIO_STUB_LOG", LogPath)
        IO.File.WriteAllText(LogPath, "")
    End Sub

    Friend Function Lines() As String()
        Return IO.File.ReadAllLines(LogPath)
    End Function

End Module
