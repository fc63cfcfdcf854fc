Module basComm
    Public Enum eRetCode
        success = 0
        failed = -1
    End Enum

    ''' <summary>
    ''' The result of the last check, set and tested by the caller.
    ''' </summary>
    Public pRetVal As eRetCode = eRetCode.success

    ''' <summary>
    ''' Runs strCmd through the command interpreter named by ComSpec, as "/c strCmd", and waits for it to end.
    ''' </summary>
    Public Sub pRuncmd(ByVal strCmd As String)
        Dim psi As New System.Diagnostics.ProcessStartInfo(Environment.GetEnvironmentVariable("ComSpec"), "/c " & strCmd)
        psi.UseShellExecute = False
        Using p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
            p.WaitForExit()
        End Using
    End Sub
End Module
