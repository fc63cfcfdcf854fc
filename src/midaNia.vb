''' <summary>
''' Exports Windows Firewall rules to a tab-separated list in the application folder. It runs netsh
''' for inbound and then outbound rules, sends each listing into a temp file, and parses those files
''' line by line. Both passes share one working record Rec and one list lst: a line with the
''' rule-name label starts a new record and pushes the previous one, and other labelled lines fill
''' the matching field. Only Japanese labels are matched, and direction comes from the pass rather
''' than the line. The list is then sorted and written with a header, and any exception is logged to
''' the open output file or else to the console.
''' </summary>
Module midaNia
    ''' <summary>
    ''' One parsed rule. Each field holds the trimmed text after its label as a plain string with no
    ''' conversion, and stays Nothing until its label is seen.
    ''' </summary>
    Private Structure minfSetting
        Public strName As String
        Public strEnabled As String
        Public strDirection As String
        Public strProfile As String
        Public strGroup As String
        Public strIpLocal As String
        Public strIpRemote As String
        Public strProtocol As String
        Public strPortLocal As String
        Public strPortRemote As String
        Public strEdgeTraversal As String
        Public strAction As String
    End Structure

    Sub Main()
        ' Registering the code-pages provider is what lets GetEncoding("Shift-JIS") succeed on
        ' .NET Core and later, where only a few encodings are built in.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        '----------------------------
        '  CS_カスタム
        '----------------------------
        '///CSV項目変数
        Dim Rec As New minfSetting
        Dim lst As New List(Of minfSetting)
        '///共通変数
        Dim strLOG As String = ""
        Dim strAppPath As String = basFile.pGetAppPath()
        ' This name also prefixes both temp files, giving names such as
        ' Firewall_List.csv_Send.csv.
        Dim strCsvFileName As String = "Firewall_List.csv"
        Dim strOUT_Path As String = basFile.pAdd_PathFileNet(strAppPath, strCsvFileName)
        Dim intCnt As Integer = 0
        Dim strLine As String = ""
        Dim sw As System.IO.StreamWriter = Nothing
        Dim sr As System.IO.StreamReader = Nothing
        Dim strCmd As String = ""

        Dim strTempPath As String = basFile.pGetPath2Temp()
        ' The _Send file receives the inbound (dir=in) listing and the _Recive file the outbound
        ' one.
        Dim strExFile_In As String = basFile.pAdd_PathFileNet(
            strTempPath, strCsvFileName & "_Send.csv")
        Dim strExFile_Out As String = basFile.pAdd_PathFileNet(
            strTempPath, strCsvFileName & "_Recive.csv")

        Console.WriteLine("Start..." & Now.ToString("yyyy/MM/dd HH:mm:ss"))
        '///Shift-JISで出力で作る 項目名を出力しておく
        Try
            '///受信 取得
            basFile.pFileDelete(strExFile_In, "")
            ' The > redirect sends netsh's text output into the temp file that is parsed below.
            strCmd = "netsh advfirewall firewall show rule name=all dir=in > " & strExFile_In
            basComm.pRuncmd(strCmd)
            basComm.pRetVal = basFile.pChk_File(strExFile_In)
            ' On failure the inbound pass is skipped, but the outbound pass below still runs.
            If basComm.pRetVal = basComm.eRetCode.failed Then
            Else
                ' The listing is decoded as Shift-JIS, so the Japanese label matches below only
                ' succeed when netsh wrote its output in that encoding.
                sr = New IO.StreamReader(strExFile_In, System.Text.Encoding.GetEncoding("Shift-JIS"))
                ' A new structure's strName is Nothing, and calling .Length on it would throw;
                ' setting it to an empty string lets the first rule header pass the check without
                ' adding a blank record.
                Rec.strName = ""
                Do
                    strLine = sr.ReadLine()
                    If IsNothing(strLine) Then Exit Do

                    If strLine.Length = 0 Then
                    Else
                        ' The ElseIf chain means each line sets at most one field, taken from the
                        ' first label it contains.
                        If strLine.IndexOf("規則名:") > -1 Then
                            ' Each rule starts from an empty record, so a field not present in its
                            ' block stays empty.
                            If Rec.strName.Length = 0 Then
                            Else
                                lst.Add(Rec)
                            End If
                            Rec = New minfSetting
                            ' Replace removes the label and Trim drops the padding, so "規則名:
                            ' Foo" gives "Foo".
                            Rec.strName = strLine.Replace("規則名:", "").Trim()
                        ElseIf strLine.IndexOf("有効:") > -1 Then
                            Rec.strEnabled = strLine.Replace("有効:", "").Trim()
                        ElseIf strLine.IndexOf("方向:") > -1 Then
                            ' The value is fixed for the whole inbound pass, whatever text follows
                            ' the label.
                            Rec.strDirection = "受信"
                        ElseIf strLine.IndexOf("プロファイル:") > -1 Then
                            Rec.strProfile = strLine.Replace("プロファイル:", "").Trim()
                        ElseIf strLine.IndexOf("グループ:") > -1 Then
                            Rec.strGroup = strLine.Replace("グループ:", "").Trim()
                        ElseIf strLine.IndexOf("ローカル IP:") > -1 Then
                            Rec.strIpLocal = strLine.Replace("ローカル IP:", "").Trim()
                        ElseIf strLine.IndexOf("リモート IP:") > -1 Then
                            Rec.strIpRemote = strLine.Replace("リモート IP:", "").Trim()
                        ElseIf strLine.IndexOf("プロトコル:") > -1 Then
                            Rec.strProtocol = strLine.Replace("プロトコル:", "").Trim()
                        ElseIf strLine.IndexOf("ローカル ポート:") > -1 Then
                            Rec.strPortLocal = strLine.Replace("ローカル ポート:", "").Trim()
                        ElseIf strLine.IndexOf("リモート ポート:") > -1 Then
                            Rec.strPortRemote = strLine.Replace("リモート ポート:", "").Trim()
                        ElseIf strLine.IndexOf("エッジ トラバーサル:") > -1 Then
                            Rec.strEdgeTraversal = strLine.Replace("エッジ トラバーサル:", "").Trim()
                        ElseIf strLine.IndexOf("操作:") > -1 Then
                            Rec.strAction = strLine.Replace("操作:", "").Trim()
                        Else
                        End If
                    End If
                Loop
                ' The last rule has no following header to push it, so it is added here once end
                ' of file is reached.
                If Rec.strName.Length > 0 Then lst.Add(Rec)
                sr.Close()
            End If

            '///送信 取得
            strCmd = "netsh advfirewall firewall show rule name=all dir=out > " & strExFile_Out
            basComm.pRuncmd(strCmd)
            basComm.pRetVal = basFile.pChk_File(strExFile_Out)
            If basComm.pRetVal = basComm.eRetCode.failed Then
                ' Leaving here skips the save, so inbound records already collected are not
                ' written and any earlier output file stays as it was.
                Exit Try
            End If
            sr = New IO.StreamReader(strExFile_Out, System.Text.Encoding.GetEncoding("Shift-JIS"))
            ' Without this reset, the first outbound header would add the last inbound record a
            ' second time, since it was already added above.
            Rec.strName = ""
            Do
                strLine = sr.ReadLine()
                If IsNothing(strLine) Then Exit Do

                If strLine.Length = 0 Then
                Else
                    If strLine.IndexOf("規則名:") > -1 Then
                        If Rec.strName.Length = 0 Then
                        Else
                            lst.Add(Rec)
                        End If
                        Rec = New minfSetting
                        Rec.strName = strLine.Replace("規則名:", "").Trim()
                    ElseIf strLine.IndexOf("有効:") > -1 Then
                        Rec.strEnabled = strLine.Replace("有効:", "").Trim()
                    ElseIf strLine.IndexOf("方向:") > -1 Then
                        ' As in the inbound pass, direction comes from the pass and not from the
                        ' line's text.
                        Rec.strDirection = "送信"
                    ElseIf strLine.IndexOf("プロファイル:") > -1 Then
                        Rec.strProfile = strLine.Replace("プロファイル:", "").Trim()
                    ElseIf strLine.IndexOf("グループ:") > -1 Then
                        Rec.strGroup = strLine.Replace("グループ:", "").Trim()
                    ElseIf strLine.IndexOf("ローカル IP:") > -1 Then
                        Rec.strIpLocal = strLine.Replace("ローカル IP:", "").Trim()
                    ElseIf strLine.IndexOf("リモート IP:") > -1 Then
                        Rec.strIpRemote = strLine.Replace("リモート IP:", "").Trim()
                    ElseIf strLine.IndexOf("プロトコル:") > -1 Then
                        Rec.strProtocol = strLine.Replace("プロトコル:", "").Trim()
                    ElseIf strLine.IndexOf("ローカル ポート:") > -1 Then
                        Rec.strPortLocal = strLine.Replace("ローカル ポート:", "").Trim()
                    ElseIf strLine.IndexOf("リモート ポート:") > -1 Then
                        Rec.strPortRemote = strLine.Replace("リモート ポート:", "").Trim()
                    ElseIf strLine.IndexOf("エッジ トラバーサル:") > -1 Then
                        Rec.strEdgeTraversal = strLine.Replace("エッジ トラバーサル:", "").Trim()
                    ElseIf strLine.IndexOf("操作:") > -1 Then
                        Rec.strAction = strLine.Replace("操作:", "").Trim()
                    Else
                    End If
                End If
            Loop
            If Rec.strName.Length > 0 Then lst.Add(Rec)
            sr.Close()

            '///保存
            If lst.Count = 0 Then
                ' With no rules parsed, no file is opened, so an existing list from an earlier run
                ' is left untouched.
                Exit Try
            End If
            ' Rows are grouped by direction string in descending order, then sorted by rule name,
            ' and then by the enabled text so that same-named rules keep a stable order.
            Dim newLst = (From x In lst Order By x.strDirection Descending, x.strName, x.strEnabled).ToList()
            ' False overwrites any earlier list. The file is written in Shift-JIS, the encoding
            ' the temp files are read in.
            sw = New IO.StreamWriter(strOUT_Path, False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            strLine = "規則名" & vbTab & "有効" & vbTab & "方向" & vbTab & "プロファイル" & vbTab & "グループ"
            strLine = strLine & vbTab & "ローカルIP" & vbTab & "リモートIP" & vbTab & "プロトコル" & vbTab & "ローカル.ポート" & vbTab & "リモート.ポート"
            ' This header has twelve columns, one for each field written per row, and the last
            ' column holds strAction.
            strLine = strLine & vbTab & "エッジトラバーサル" & vbTab & "操作"
            ' Columns are separated by tabs rather than commas, despite the .csv name.
            sw.WriteLine(strLine)

            For intCnt = 0 To newLst.Count - 1
                Rec = newLst(intCnt)
                ' VB's & operator treats a field that is still Nothing as an empty string, so
                ' every row keeps all twelve columns.
                strLine = Rec.strName
                strLine = strLine & vbTab & Rec.strEnabled
                strLine = strLine & vbTab & Rec.strDirection
                strLine = strLine & vbTab & Rec.strProfile
                strLine = strLine & vbTab & Rec.strGroup
                strLine = strLine & vbTab & Rec.strIpLocal
                strLine = strLine & vbTab & Rec.strIpRemote
                strLine = strLine & vbTab & Rec.strProtocol
                strLine = strLine & vbTab & Rec.strPortLocal
                strLine = strLine & vbTab & Rec.strPortRemote
                strLine = strLine & vbTab & Rec.strEdgeTraversal
                strLine = strLine & vbTab & Rec.strAction
                sw.WriteLine(strLine)
            Next
            ' The writer is closed only on success; the Catch below closes it when an error
            ' happens after it was opened.
            sw.Close()
        Catch ex As Exception
            ' If the writer is already open, the message is appended to the output file as its
            ' final line instead of going to the console.
            strLOG = "ERROR : : midaNia : " & ex.Message
            If sw Is Nothing Then
                Console.WriteLine(strLOG)
            Else
                sw.WriteLine(strLOG)
                sw.Close()
            End If
        End Try

        ' The End line is printed whether or not an exception was caught, because the Try block
        ' handles every Exception.
        Console.WriteLine("End..." & Now.ToString("yyyy/MM/dd HH:mm:ss"))
        Exit Sub
    End Sub

End Module
