'* Stand-in for FileUpdater.exe, the outside program that PELVELIN.Update
'* starts for a restart update; written from that caller alone.
'*   FileUpdater "<pid>" "<message>" "<script path>"
'* Prints the message, waits for process <pid> to end, then starts the
'* script and exits with its exit code (1 where it can't be started).
Module FileUpdater
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Usage: FileUpdater <pid> <message> <script path>")
            Return 1
        End If
        Console.WriteLine(args(1))

        Try
            Process.GetProcessById(CInt(args(0))).WaitForExit()
        Catch ex As ArgumentException
            '* The process has already ended.
        End Try

        Try
            Dim proc As Process = Process.Start(args(2))
            proc.WaitForExit()
            Return proc.ExitCode
        Catch ex As Exception
            Console.WriteLine("Cannot start " & args(2) & ": " & ex.Message)
            Return 1
        End Try
    End Function
End Module
