Imports System.Reflection

Public Class FilesTests
    Private ReadOnly host As New TestHost
    Private ReadOnly plugin As New session_Files(host)
    ''' <summary>
    ''' Names and contents alternate. sdcard.txt repeats tag 982000123456789 with and without the
    ''' space, movement.txt repeats one tag under a header, nlis.txt has two header lines, and
    ''' notes.txt has no tag.
    ''' </summary>
    Private ReadOnly folder As String = TestHost.NewFolder(
        "sdcard.txt", "982 000123456789,A,B,10:20:30,15/03/2024" & vbCrLf & "982000123456790,A,B,11:00:00,16/03/2024" & vbCrLf & "982000123456789,A,B,12:00:00,17/03/2024" & vbCrLf,
        "movement.txt", "Date,Tag" & vbCrLf & "15/03/2024,982000123456791" & vbCrLf & "16/03/2024,982 000123456791" & vbCrLf,
        "nlis.txt", "Movement report" & vbCrLf & "Count,Tag,Date,PIC" & vbCrLf & "1,982 000123456792,15/03/2024,3ABCD123,a,b,c" & vbCrLf & "2,982 000123456793,16/03/2024,3ABCD123,a,b,c" & vbCrLf,
        "notes.txt", "nothing" & vbCrLf & "to see" & vbCrLf & "here" & vbCrLf)

    ''' <summary>Lists the folder as the user would pick it in the folder dialog, or cancels it.</summary>
    Private Function List(ByVal pick As Boolean) As struct_SessionObj()
        ' Reflection reaches the plug-in's private dialog to preset its folder, so this string
        ' must match the field name in session_Files.
        Dim dlg = CType(GetType(session_Files).GetField("m_folderBrowserDialog", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(plugin), FolderBrowserDialog)
        dlg.SelectedPath = folder
        ' Armed before listSessions, whose modal dialog blocks this thread; the timer then clicks
        ' OK or Cancel.
        TestHost.AnswerDialog(Function(f) If(pick, f.AcceptButton, f.CancelButton))
        Dim count As Integer
        Dim sessions = plugin.listSessions(count)
        ' Entries past count are cut off.
        Return sessions.Take(count).ToArray()
    End Function

    Private Function Id(ByVal name As String) As String
        Return IO.Path.Combine(folder, name)
    End Function

    <Fact>
    Public Sub ListsTheDataFilesWithTypeAndCount()
        ' Ordered by full path, so by file name. notes.txt is not listed, and each bracket matches
        ' the file's count of tag lines.
        Dim names = List(True).OrderBy(Function(s) s.id).Select(Function(s) s.name).ToArray()
        Assert.Equal({"Movement file [2]: movement.txt", "NLIS Transfer file [2]: nlis.txt", "Allflex SDCard file [3]: sdcard.txt"}, names)
        Assert.True(host.buttonDelete.Enabled And host.buttonDownload.Enabled)
        Assert.Equal("Import File", host.buttonDownload.Text)
    End Sub

    <Fact>
    Public Sub CancelledFolderDialogListsNothing()
        Assert.Empty(List(False))
        Assert.False(host.buttonDelete.Enabled Or host.buttonDownload.Enabled)
    End Sub

    <Fact>
    Public Sub ImportsEachFileAndCountsRepeatsAsDuplicates()
        List(True)
        Dim ds As New dsSession
        ' Three lines, but the first and third give the same id "982 000123456789", so 2 rows are
        ' new. That row keeps the first line's 15/03 10:20.
        Assert.Equal(2, plugin.getSessionRecords(Id("sdcard.txt"), ds))
        ' Both lines carry tag ...791, so 1 row is added.
        Assert.Equal(1, plugin.getSessionRecords(Id("movement.txt"), ds))
        plugin.getSessionRecords(Id("nlis.txt"), ds)
        Dim rows = ds.SessionRecord.Rows.Cast(Of DataRow).Select(Function(r) r("session") & "|" & r("EID") & "|" & CDate(r("recdate")).ToString("yyyy-MM-dd HH:mm")).ToArray()
        Assert.Equal({"sdcard.txt|982 000123456789|2024-03-15 10:20", "sdcard.txt|982 000123456790|2024-03-16 11:00",
                      "movement.txt|982 000123456791|2024-03-15 00:00",
                      "nlis.txt|982 000123456792|2024-03-15 00:00", "nlis.txt|982 000123456793|2024-03-16 00:00"}, rows)
        ' The status counts all 3 lines read, not the 2 rows added.
        Assert.Contains("Imported 3 Allflex SDCard file: sdcard.txt recs.", host.Status)
        ' A file with no tag line adds nothing and returns 0.
        Assert.Equal(0, plugin.getSessionRecords(Id("notes.txt"), ds))
    End Sub

    <Fact>
    Public Sub ImportOfAFileGoneSinceListingShowsTheErrorAndAddsNothing()
        List(True)
        IO.File.Delete(Id("sdcard.txt"))
        ' Accepts the modal form that shows the error, so getSessionRecords can return.
        TestHost.AnswerDialog(Function(f) f.AcceptButton)
        Assert.Equal(0, plugin.getSessionRecords(Id("sdcard.txt"), New dsSession))
        Assert.Contains("Imported 0 Allflex SDCard file: sdcard.txt recs.", host.Status)
    End Sub

    <Fact>
    Public Sub DeletesAListedFile()
        List(True)
        ' Once the file is deleted, canClearSession gives False for its id.
        Assert.True(plugin.clearSession(Id("movement.txt")))
        Assert.False(IO.File.Exists(Id("movement.txt")))
        Assert.False(plugin.canClearSession(Id("movement.txt")))
    End Sub
End Class
