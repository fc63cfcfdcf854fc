Module basFile
    ''' <summary>
    ''' The folder of the running program.
    ''' </summary>
    Public Function pGetAppPath() As String
        Return System.IO.Path.GetDirectoryName(
            System.Reflection.Assembly.GetExecutingAssembly().Location
        )
    End Function

    ''' <summary>
    ''' The user's temp folder (TMPDIR on Unix).
    ''' </summary>
    Public Function pGetPath2Temp() As String
        Return System.IO.Path.GetTempPath()
    End Function

    ''' <summary>
    ''' The folder and the file name joined into one path.
    ''' </summary>
    Public Function pAdd_PathFileNet(ByVal strPath As String, ByVal strFile As String) As String
        Return System.IO.Path.Combine(strPath, strFile)
    End Function

    ''' <summary>
    ''' Deletes strFile, found in the folder strPath ("" when strFile is the whole path), when it is there.
    ''' </summary>
    Public Sub pFileDelete(ByVal strFile As String, ByVal strPath As String)
        Dim strTarget As String = pAdd_PathFileNet(strPath, strFile)
        If System.IO.File.Exists(strTarget) Then
            System.IO.File.Delete(strTarget)
        End If
    End Sub

    ''' <summary>
    ''' success when the file is there, else failed.
    ''' </summary>
    Public Function pChk_File(ByVal strFile As String) As basComm.eRetCode
        If System.IO.File.Exists(strFile) Then
            Return basComm.eRetCode.success
        End If
        Return basComm.eRetCode.failed
    End Function
End Module
