''' <summary>
''' A temporary folder in which the tests write tlogs and run the built CheckTlogs.exe as a process,
''' through mono where the OS is not Windows.
''' </summary>
Friend NotInheritable Class TlogFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "CheckTlogs." & Guid.NewGuid().ToString("N"))

    Public Sub New(ParamArray folders As String())
        Directory.CreateDirectory(Root)
        For Each folder In folders
            Directory.CreateDirectory(PathOf(folder))
        Next
    End Sub

    Public Function PathOf(relativePath As String) As String
        Return Path.Combine(Root, relativePath)
    End Function

    ''' <summary>Runs the program with arguments as typed on a command line; returns its exit code.</summary>
    Public Function Run(arguments As String, ByRef output As String) As Integer
        Dim program As String = GetType(CmdLineArgs).Assembly.Location
        Dim info As New ProcessStartInfo(program, arguments)
        If Path.DirectorySeparatorChar <> "\"c Then
            info.FileName = "mono"
            ' Mono splits Arguments as a shell would, so each word is quoted to keep its backslashes.
            info.Arguments = """" & program & """ """ & arguments.Replace(" ", """ """) & """"
            info.EnvironmentVariables("MONO_IOMAP") = "all"
        End If
        info.WorkingDirectory = Root
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using process As Process = Process.Start(info)
            ' A run that hangs is stopped, so that its test fails on the output it gave.
            If Not process.WaitForExit(60000) Then process.Kill()
            output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return process.ExitCode
        End Using
    End Function

    ''' <summary>Joins 32-byte ARS records into the bytes of one tlog.</summary>
    Public Shared Function ArsTlog(ParamArray records As Byte()()) As Byte()
        Return records.SelectMany(Function(record) record).ToArray()
    End Function

    ''' <summary>A 32-byte ARS record: its first byte, the packed store number in bytes 5 to 7, and the record count in byte 15.</summary>
    Public Shared Function ArsRecord(first As Byte, Optional store5 As Byte = 0, Optional store6 As Byte = 0, Optional store7 As Byte = 0, Optional count As Byte = 0) As Byte()
        Dim record(31) As Byte
        record(0) = first : record(5) = store5 : record(6) = store6 : record(7) = store7 : record(15) = count
        Return record
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

End Class
