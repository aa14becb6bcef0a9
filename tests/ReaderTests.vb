Public Class StickReaderTests
    Implements IDisposable
    Private ReadOnly host As New TestHost
    Private ReadOnly plugin As New session_AllFlex(host)
    ''' <summary>
    ''' The second line fits no record pattern. The first has a space, a weight and kg; the third
    ''' has no space, a weight and no units.
    ''' </summary>
    Private ReadOnly reader As ReaderStandIn = host.StartReader(TestHost.NewFolder(
        "MEMORY.TXT", "982 000123456789 412.5 kg" & vbCrLf & "battery low" & vbCrLf & "982000123456790 380" & vbCrLf))

    Public Sub Dispose() Implements IDisposable.Dispose
        reader.Stop()
    End Sub

    <Fact>
    Public Sub ListsTheMemory()
        Dim count As Integer
        Assert.Equal("Memory", plugin.listSessions(count)(0).name)
        Assert.Equal(1, count)
        Assert.Equal("Clear Memory", host.buttonDelete.Text)
        Assert.Equal("Download Memory", host.buttonDownload.Text)
    End Sub

    <Fact>
    Public Sub DownloadsTheMemoryOnceUntilCleared()
        Dim ds As New dsSession
        ' Session "0" is the memory. "battery low" is skipped, giving two rows under "Memory 1"
        ' with weights 412.5 and 380.
        Assert.Equal(2, plugin.getSessionRecords("0", ds))
        Dim rows = ds.SessionRecord.Rows.Cast(Of DataRow).Select(Function(r) r("session") & "|" & r("EID") & "|" & r("weight")).ToArray()
        Assert.Equal({"Memory 1|982 000123456789|412.5", "Memory 1|982 000123456790|380"}, rows)
        Assert.Equal(-1, plugin.getSessionRecords("0", New dsSession))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheMemory()
        Assert.True(plugin.clearSession("0"))
        Assert.Equal(0, plugin.getSessionRecords("0", New dsSession))
        Assert.Contains("reader: nothing in memory to download.", host.Status)
    End Sub
End Class

Public Class LoggerTests
    Implements IDisposable
    Private ReadOnly host As New TestHost
    Private ReadOnly plugin As New session_AllFlex_Logger(host)
    Private ReadOnly reader As ReaderStandIn = host.StartReader(TestHost.NewFolder(
        "C/SD1.TXT", "982 000123456700" & vbCrLf,
        "D/LOG1.TXT", "982 000123456789,A,B,10:20:30,15/03/2024" & vbCrLf & "982000123456789,A,B,10:25:30,15/03/2024" & vbCrLf & "garbage" & vbCrLf & "982 000123456790" & vbCrLf,
        "D/LOG2.TXT", "982 000123456791" & vbCrLf))

    Public Sub Dispose() Implements IDisposable.Dispose
        reader.Stop()
    End Sub

    ''' <summary>Lists the files, answering selectStore with the named button.</summary>
    Private Function List(ByVal store As String) As String()
        ' FirstOrDefault gives Nothing for a form without that button, so AnswerDialog keeps
        ' waiting for the store dialog.
        TestHost.AnswerDialog(Function(f) f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = store))
        Dim count As Integer
        Return plugin.listSessions(count).Take(count).Select(Function(s) s.id).OrderBy(Function(id) id).ToArray()
    End Function

    <Fact>
    Public Sub ListsTheFilesOfThePickedStore()
        ' "Use Main Memory" lists store D, and "Use SD Card Memory" lists store C.
        Assert.Equal({"D:\LOG1.TXT", "D:\LOG2.TXT"}, List("Use Main Memory"))
        Assert.Equal({"C:\SD1.TXT"}, List("Use SD Card Memory"))
    End Sub

    <Fact>
    Public Sub DownloadsAListedFileCountingRepeats()
        List("Use Main Memory")
        Dim ds As New dsSession
        Assert.Equal(2, plugin.getSessionRecords("D:\LOG1.TXT", ds))
        Dim rows = ds.SessionRecord.Rows.Cast(Of DataRow).Select(Function(r) r("session") & "|" & r("EID") & "|" & CDate(r("recdate")).ToString("yyyy-MM-dd HH:mm")).ToArray()
        ' Three of the four lines fit and ...789 repeats, so 2 rows. ...790 has no date, so it
        ' keeps the 10:25 left by the line before it.
        Assert.Equal({"D:\LOG1.TXT|982 000123456789|2024-03-15 10:20", "D:\LOG1.TXT|982 000123456790|2024-03-15 10:25"}, rows)
        Assert.Contains("D:\LOG1.TXT -> read: 3, new:2 added.", host.Status)
        Assert.Equal(0, plugin.getSessionRecords("D:\LOG9.TXT", ds))
        Assert.Contains("reader: can't find the data logger session D:\LOG9.TXT file.", host.Status)
    End Sub

    <Fact>
    Public Sub DownloadsALastRecordWithNoLineEndOnce()
        ' Plays a logger whose file ends with no CR or LF after its last record.
        Dim peer As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        peer.Start()
        host.Device = New commport(New Rs232("127.0.0.1", CType(peer.LocalEndpoint, Net.IPEndPoint).Port) With {.name = "logger", .writeRead_Delay = 50})
        Dim serving As New Threading.Thread(Sub()
                                                Dim stream = peer.AcceptTcpClient().GetStream()
                                                ' Each reply waits for a CR-ended command. The first
                                                ' answers the listing; the second sends one record
                                                ' with no line end, which must still give exactly
                                                ' one row.
                                                For Each reply As String In {"D:\LOG3.TXT" & vbCrLf, "982 000123456791"}
                                                    Do Until stream.ReadByte() = 13
                                                    Loop
                                                    stream.Write(Text.Encoding.ASCII.GetBytes(reply), 0, reply.Length)
                                                Next
                                            End Sub) With {.IsBackground = True}
        serving.Start()
        Assert.Equal({"D:\LOG3.TXT"}, List("Use Main Memory"))
        Dim ds As New dsSession
        Assert.Equal(1, plugin.getSessionRecords("D:\LOG3.TXT", ds))
        Assert.Equal("982 000123456791", ds.SessionRecord.Rows(0)("EID"))
        peer.Stop()
    End Sub
End Class
