Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Runs midaNia.Main() as the program runs, with ComSpec and PATH on the stand-ins of stubs/
''' and a rule store that each test writes. One class, as the tests share the environment.
''' </summary>
Public Class MainTests
    Private Shared ReadOnly strTemp As String = Path.GetTempPath()
    ''' <summary>
    ''' Climbs four folders up from the test output folder to reach the stubs folder, whose cmd
    ''' becomes ComSpec.
    ''' </summary>
    Private Shared ReadOnly strStubs As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "stubs"))
    Private Shared ReadOnly strLabels() As String = {"規則名", "有効", "方向", "プロファイル", "グループ", "ローカル IP", "リモート IP",
        "プロトコル", "ローカル ポート", "リモート ポート", "エッジ トラバーサル", "操作"}
    Private ReadOnly strWork As String = Path.Combine(strTemp, "midaNia.Tests")
    Private ReadOnly strList As String = Path.Combine(AppContext.BaseDirectory, "Firewall_List.csv")

    ''' <summary>
    ''' xUnit builds a new instance per test, so this setup runs before each test; deleting strList
    ''' keeps a list left by an earlier run from passing the asserts.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(strWork)
        Environment.SetEnvironmentVariable("TMPDIR", strWork)
        Environment.SetEnvironmentVariable("ComSpec", Path.Combine(strStubs, "cmd"))
        ' The ":" separator puts stubs ahead of the usual PATH entries on Unix.
        Environment.SetEnvironmentVariable("PATH", strStubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("NETSH_RULES", Path.Combine(strWork, "rules.txt"))
        File.Delete(strList)
    End Sub

    ''' <summary>Writes the store, each rule's values in the order of strLabels, as netsh prints them.</summary>
    Private Shared Sub WriteStore(ParamArray rules()() As String)
        ' Each field becomes a line such as "規則名:    B 受信", a blank line separates rules, and one
        ' final LF ends the text.
        File.WriteAllText(Environment.GetEnvironmentVariable("NETSH_RULES"),
            String.Join(vbLf & vbLf, rules.Select(Function(r) String.Join(vbLf, r.Select(Function(v, i) strLabels(i) & ":    " & v)))) & vbLf)
    End Sub

    <Fact>
    Public Sub Main_ListsOutboundFirstThenByName()
        Dim inB() As String = {"B 受信", "いいえ", "受信", "ドメイン", "G1", "任意", "10.0.0.0/8", "TCP", "80", "任意", "いいえ", "許可"}
        Dim outZ() As String = {"Z 送信", "いいえ", "送信", "すべて", "G2", "192.168.1.1", "任意", "UDP", "任意", "53", "はい", "ブロック"}
        Dim inA() As String = {"A 受信", "はい", "受信", "パブリック", "G3", "LocalSubnet", "任意", "ICMPv4", "445", "1024", "遅延", "ブロック"}
        ' Stored order is inB, outZ, inA; the expected order is outZ, then inA before inB, so
        ' outbound comes first and names order the rest.
        WriteStore(inB, outZ, inA)

        midaNia.Main()

        Dim strLines() As String = File.ReadAllLines(strList, Encoding.GetEncoding("Shift-JIS"))
        ' The header differs from strLabels: spaces are dropped, but each port label takes a "."
        ' in their place.
        Assert.Equal({
            "規則名	有効	方向	プロファイル	グループ	ローカルIP	リモートIP	プロトコル	ローカル.ポート	リモート.ポート	エッジトラバーサル	操作",
            String.Join(vbTab, outZ), String.Join(vbTab, inA), String.Join(vbTab, inB)}, strLines)
    End Sub

    <Fact>
    Public Sub Main_WritesNoListWhenTempOrListCannotBeWritten()
        WriteStore({"A", "はい", "送信", "すべて", "G", "任意", "任意", "TCP", "任意", "任意", "いいえ", "許可"})

        ' GetTempPath follows TMPDIR on Unix, so a missing folder leaves no usable temp.
        Environment.SetEnvironmentVariable("TMPDIR", Path.Combine(strWork, "missing"))
        midaNia.Main()
        Assert.False(File.Exists(strList))

        Environment.SetEnvironmentVariable("TMPDIR", strWork)
        ' A folder at the list's path makes writing the file fail.
        Directory.CreateDirectory(strList)
        Dim swOut As New StringWriter()
        Dim oldOut As TextWriter = Console.Out
        Console.SetOut(swOut)
        Try
            midaNia.Main()
        Finally
            Console.SetOut(oldOut)
            Directory.Delete(strList)
        End Try
        Assert.Contains("ERROR : : midaNia : ", swOut.ToString())
    End Sub
End Class
