'* Starts PELVELIN.Update as a program would:
'*   UpdateExample <local update folder> [<remote update folder>] [/async]
Module UpdateExample
    ''' <summary>
    ''' Set only by UpdateDone, so in /async mode Main cannot return before the background update
    ''' reports back.
    ''' </summary>
    Private mDone As New System.Threading.ManualResetEvent(False)

    Function Main(ByVal args() As String) As Integer
        ' Only a final "/async" counts, and ReDim Preserve drops it, so "L R /async" leaves args =
        ' {"L", "R"} and the checks below see only folders.
        Dim async As Boolean = args.Length > 0 AndAlso args(args.Length - 1) = "/async"
        If async Then ReDim Preserve args(args.Length - 2)
        If args.Length = 0 Then
            Console.WriteLine("Usage: UpdateExample <local update folder> [<remote update folder>] [/async]")
            Return 1
        End If
        Dim remote As String = Nothing
        If args.Length > 1 Then remote = args(1)

        Dim updater As New PELVELIN.Update
        Try
            If async Then
                updater.DoUpdate(args(0), remote, Nothing, AddressOf UpdateDone)
                ' Without this wait, Main would print "Update done." and return while the
                ' background update is still running.
                mDone.WaitOne()
            Else
                updater.DoUpdate(args(0), remote, Nothing)
            End If
        Catch ex As PELVELIN.Update.UpdateException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Console.WriteLine("Update done.")
        Return 0
    End Function

    Private Sub UpdateDone(ByVal result As IAsyncResult)
        mDone.Set()
    End Sub
End Module
