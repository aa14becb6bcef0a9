' Lets the user pick a folder, classifies its top-level .txt files by matching their first lines
' against regexes, and imports animal ID records from a chosen file into the session dataset.
' listSessions shows the folder dialog, runs testFile on each file and caches path, type and line
' count in m_Sessions. getSessionRecords finds a file in that cache and passes it to
' ReadNLISImportFile or ReadFile. So listSessions must run on the same instance before
' getSessionRecords, or every lookup fails. Progress and results are reported through
' Message.StatusMessage.
Imports System.IO
Imports System.Text.RegularExpressions
Imports dalritix.IO.Serial.Devices.Interfaces

<sessionPluginAttribute("File", "NLIS, Movement and AllFlex SDCard file handler", IDevice.eDev.generic, False)> Public Class session_Files
    Implements ISession

    Private m_objMessage As IMessage
    Private m_folderBrowserDialog As FolderBrowserDialog
    ''' <summary>
    ''' Number of valid entries in m_Sessions; getSessionRecords scans only this many.
    ''' </summary>
    Private m_SessionCount As Integer
    ''' <summary>
    ''' Cache that runs parallel to the list listSessions returns, but here name holds the full
    ''' path, num holds the eFileType and nrecs holds the row estimate from testFile.
    ''' </summary>
    Private m_Sessions(0) As struct_SessionObj
    Private m_ftype As eFileType

    Public Property Message() As IMessage Implements ISession.Message
        Get
            Return m_objMessage
        End Get
        Set(ByVal value As IMessage)
            m_objMessage = value
        End Set
    End Property

    Public Sub New(ByRef objMsg As IMessage)
        m_objMessage = objMsg
        m_folderBrowserDialog = New FolderBrowserDialog
        With m_folderBrowserDialog
            .Description = "Select the directory to search for data files."
            .ShowNewFolderButton = False
            .RootFolder = Environment.SpecialFolder.MyComputer
        End With
    End Sub


    ''' <summary>
    ''' Deletes the file whose path is session_id and returns True only when it existed; otherwise
    ''' the function ends without a Return and yields False.
    ''' </summary>
    Public Function clearSession(ByVal session_id As String) As Boolean Implements ISession.clearSession
        If System.IO.File.Exists(session_id) Then
            System.IO.File.Delete(session_id)
            Return True
        End If
    End Function

    Public Function listSessions(ByRef count As Integer) As struct_SessionObj() Implements ISession.listSessions
        ' Starts with a single placeholder entry so the caller always gets a non-empty array; when
        ' a file is recognised, the first real entry overwrites index 0, since count - 1 is then
        ' 0.
        Dim sessions(0) As struct_SessionObj
        Dim fn As String
        Dim ft As eFileType = eFileType.unknown
        Dim ddesc As String = ""
        Dim n As Integer = 0

        sessions(0).id = ""
        sessions(0).name = "No Files Found."
        sessions(0).num = 0
        count = 0

        ' Clears the cache so paths found in a previously chosen folder can no longer be looked
        ' up.
        m_SessionCount = 0
        m_Sessions = Nothing


        ' Both buttons stay disabled unless at least one file is recognised below.
        Message.buttonDelete.Enabled = False
        Message.buttonDownload.Enabled = False
        Message.buttonDelete.Text = "Delete File"
        Message.buttonDownload.Text = "Import File"

        ' display dialog and let user choose a directory
        Dim dlgResult As DialogResult = m_folderBrowserDialog.ShowDialog()
        If dlgResult = Windows.Forms.DialogResult.OK Then
            sessions(0).name = "No data files found in: " & m_folderBrowserDialog.SelectedPath
            For Each fn In My.Computer.FileSystem.GetFiles(m_folderBrowserDialog.SelectedPath, FileIO.SearchOption.SearchTopLevelOnly, "*.txt")

                ' testFile returns the type and also sets n to the row estimate and ddesc to a
                ' description, which feed both the display name and the cache.
                ft = testFile(fn, n, ddesc)
                If ft <> eFileType.unknown Then
                    Dim fi As New System.IO.FileInfo(fn)

                    count = count + 1
                    ReDim Preserve sessions(count - 1)
                    With sessions(count - 1)
                        .id = fn
                        ' For example, a movement file "herd.txt" with 10 data rows is shown as
                        ' "Movement file [10]: herd.txt".
                        .name = ddesc & " file [" & n.ToString & "]: " & fi.Name
                        .num = count
                    End With

                    ' keep track of the data file information in a field here
                    m_SessionCount = count
                    ReDim Preserve m_Sessions(m_SessionCount - 1)
                    With m_Sessions(m_SessionCount - 1)
                        .id = fn
                        .name = fn
                        .num = ft
                        .nrecs = n
                    End With
                End If

            Next 'each file in the directory

        End If

        If count > 0 Then
            Message.buttonDelete.Enabled = True
            Message.buttonDownload.Enabled = True
        End If

        Return sessions
    End Function

    Public Function setSession(ByVal session_id As String) As Boolean Implements ISession.setSession
        Return True
    End Function

    ''' <summary>
    ''' Linear search by exact path; returns 0 when the path is not cached. Otherwise it returns the
    ''' reader's count of added rows, or -1 for a type with no reader, which cached entries never
    ''' have because listSessions skips unknown files.
    ''' </summary>
    Public Function getSessionRecords(ByVal session_id As String, ByRef dst As dsSession) As Integer Implements ISession.getSessionRecords
        Dim i As Integer = -1
        Dim fname As String
        Dim dfiletyp As eFileType
        Dim nrecs As Integer
        Dim n As Integer

        For n = 0 To m_SessionCount - 1
            If m_Sessions(n).id.Equals(session_id) Then
                i = n
                Exit For
            End If
        Next

        If i = -1 Then
            Message.StatusMessage("Can't find the file: " & session_id)
            Return 0
        End If

        fname = m_Sessions(i).name
        nrecs = m_Sessions(i).nrecs
        dfiletyp = m_Sessions(i).num

        n = 0
        Select Case dfiletyp
            Case eFileType.NLIS
                n = ReadNLISImportFile(nrecs, fname, dst)
            ' These three types share the regex-driven ReadFile, while NLIS files go to the
            ' fixed-column reader.
            Case eFileType.sdcard, eFileType.movement, eFileType.general
                n = ReadFile(dfiletyp, nrecs, fname, dst)
            Case Else
                n = -1

        End Select

        Return n

    End Function

    Public Function connect() As Boolean Implements ISession.connect
        Return True
    End Function

    Public Sub disConnect() Implements ISession.disConnect
    End Sub

    Public ReadOnly Property isConnected() As Boolean Implements ISession.isConnected
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' unknown marks a file that none of the patterns recognised.
    ''' </summary>
    Private Enum eFileType
        sdcard
        NLIS
        movement
        general
        unknown
    End Enum

    Public Function canClearSession(ByVal session_id As String) As Boolean Implements ISession.canClearSession
        Return System.IO.File.Exists(session_id)
    End Function


    ''' <summary>
    ''' Not anchored, so it can match anywhere in a line: three characters, an optional space, a 12
    ''' to 15 digit ID, then optionally two comma fields followed by a time and a date.
    ''' ExplicitCapture keeps only the named groups.
    ''' </summary>
    Private m_rgx_SDCard As New Regex("(?<MID>.{3})\s?(?<EID>\d{12,15})(,\S+,\S+,(?<T>\d{1,2}:\d{1,2}:\d{1,2}),(?<D>\d{1,2}\/\d{1,2}\/\d{2,4}))?", RegexOptions.ExplicitCapture Or RegexOptions.Compiled)
    ''' <summary>
    ''' Anchored: a numeric count, the ID, a date field ending in a digit or M/m (so an AM/PM suffix
    ''' passes), then four comma fields and an optional remainder.
    ''' </summary>
    Private m_rgx_NLISImport As New Regex("^(?<COUNT>\d+),(?<MID>.{3})\s?(?<EID>\d{12,15}),(?<D>[^,.]*[0-9Mm]),(?<PIC>[^,.]*),(?<EXTRA1>[^,.]*),(?<VENDORDEC>[^,.]*),(?<EXTRA2>[^,.]*),?(?<REST>.*)$", RegexOptions.ExplicitCapture Or RegexOptions.Compiled)
    ''' <summary>
    ''' Anchored: a date field first, then the ID, then anything else.
    ''' </summary>
    Private m_rgx_Movement As New Regex("^(?<D>.+[0-9Mm]),(?<MID>.{3})\s?(?<EID>\d{12,15}),?(?<REST>.*)$", RegexOptions.ExplicitCapture Or RegexOptions.Compiled)
    ''' <summary>
    ''' An optional lead-in ending with a separator (semicolon, tab, comma or space) before the ID;
    ''' the backreference then allows that same separator once after the ID.
    ''' </summary>
    Private m_rgx_general As New Regex("^((?<LEADIN>.*)(?<IFS>[;\t,\x20]))?(?<MID>.{3})\s?(?<EID>\d{12,15})\k<IFS>?(?<REST>.*)$", RegexOptions.ExplicitCapture Or RegexOptions.Compiled)
    ''' <summary>
    ''' Day, month and year use the same separator both times, and the year has 2 or 4 digits. An
    ''' optional time may follow, with an optional fractional part and an AM/PM marker.
    ''' </summary>
    Private m_rgx_date As New Regex("(?<D>\d{1,2}(?<S1>[\-\\\/])\d{1,2}\k<S1>\d\d(\d\d)?(\s+\d\d(?<S2>[\:\-])\d\d\k<S2>\d\d(\k<S2>?\d{2,3})?\s?(AM|am|PM|pm)?)?)", RegexOptions.ExplicitCapture Or RegexOptions.Compiled)

    ''' <summary>
    ''' Sets dt to the date that m_rgx_date finds in the line, when that date parses; else dt stays.
    ''' </summary>
    Private Sub findDate(ByVal line As String, ByRef dt As Date)
        Dim m As Match = m_rgx_date.Match(line)
        ' The regex accepts impossible values such as 99/99/99, so IsDate guards CDate against
        ' throwing.
        If m.Success AndAlso IsDate(m.Groups("D").Value) Then dt = CDate(m.Groups("D").Value)
    End Sub

#Region " import NLIS data file "

    ' Data File Movement Report created by http://nlis.brs.gov.au/
    Public Function ReadNLISImportFile(ByVal rowcounter As Integer, ByVal pFilename As String, ByRef dst As dsSession) As Integer
        Dim sr As StreamReader = Nothing
        Dim fi As FileInfo
        Dim eid, j, d, pic, prem, extra1, extra2 As String
        Dim flds() As String
        Dim dt As DateTime
        Dim cnt As Integer
        Dim n As Integer 'line counter
        Dim recs As Integer 'number of rows (remembering to take out junk rows)

        Try

            sr = New StreamReader(pFilename, False)
            fi = New FileInfo(pFilename)

            n = 0
            Message.StatusMessage("Importing " & pFilename & "...")
            Do Until sr.EndOfStream
                j = sr.ReadLine()
                n += 1
                If n = 1 Then
                    Message.StatusMessage(j.Trim) 'initial junky header row
                ElseIf n > 2 Then
                    Try
                        flds = j.Split(",")

                        ' Any row with too few fields, a non-numeric count or an unparsable date
                        ' throws here and is skipped by the inner Catch without stopping the
                        ' import.
                        cnt = CInt(flds(0))
                        eid = flds(1)
                        d = flds(2)
                        dt = CDate(d)
                        pic = flds(3)
                        prem = flds(4)
                        extra1 = flds(5)
                        extra2 = flds(6)

                        If Not IsNothing(dst.SessionRecord.AddSessionRecordRow(fi.Name, eid, cnt, NULL.Weight, dt.Date, pic, prem, extra1, extra2, "")) Then recs += 1
                        ' n counts from the top of the file, so with rowcounter 8 the fifth line
                        ' shows 5/8, i.e. 62.50 %.
                        Message.StatusMessage("Import progress: " & (n / rowcounter).ToString("P"))
                    Catch ex As Exception
                        Continue Do
                    End Try
                End If
            Loop

        Catch ex As Exception
            MsgBox(Me.GetType().Name & ".ReadNLISImportFile() error: " & ex.Message)
        Finally
            If Not IsNothing(sr) Then
                sr.Close()
                sr.Dispose()
            End If
            ' Reports the table's total row count, which includes rows present before this call,
            ' whereas the return value counts only this call's additions.
            Message.StatusMessage("Finished. Imported " & dst.SessionRecord.Rows.Count.ToString & " NLIS recs.")
        End Try
        ' Only added rows are counted. Headers, skipped rows and duplicates are excluded.
        Return recs
    End Function

#End Region

    ''' <summary>
    ''' Returns the file type, sets descr to its description and sets n to the number of lines left
    ''' after the type's header lines, or the lines read so far when no type matched. Any exception
    ''' returns unknown.
    ''' </summary>
    Private Function testFile(ByVal fn As String, ByRef n As Integer, ByRef descr As String) As eFileType
        Dim sr As StreamReader = Nothing
        Dim j As String

        Try
            Dim t As eFileType = eFileType.unknown

            descr = "Unknown"
            n = 0

            Message.StatusMessage("Evaluating " & fn & "...")
            sr = New StreamReader(fn, False)
            Do While Not sr.EndOfStream And n < 4 And t = eFileType.unknown
                j = sr.ReadLine()
                n += 1
                Select Case n

                    Case 1
                        If m_rgx_SDCard.IsMatch(j) Then
                            t = eFileType.sdcard : descr = "Allflex SDCard"
                        ElseIf m_rgx_general.IsMatch(j) Then
                            t = eFileType.general : descr = "List"
                        End If

                    Case 2
                        If m_rgx_Movement.IsMatch(j) Then
                            t = eFileType.movement : descr = "Movement"
                        End If

                    Case 3
                        If m_rgx_NLISImport.IsMatch(j) Then
                            t = eFileType.NLIS : descr = "NLIS Transfer"
                        End If

                End Select

            Loop

            ' Counts the remaining lines so n becomes the file's total line count.
            If t <> eFileType.unknown Then
                Do While Not sr.EndOfStream()
                    j = sr.ReadLine()
                    If Not IsNothing(j) Then n += 1 Else Exit Do
                Loop

                If t = eFileType.NLIS Then
                    n -= 2
                ElseIf t = eFileType.movement Then
                    n -= 1
                End If
            End If

            ' The Finally block still closes the reader after this Return.
            Return t

        Catch ex As Exception
        Finally
            If Not IsNothing(sr) Then
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
        End Try

        Return eFileType.unknown
    End Function

    ' The needs are really simple, just new animal and count. the separator can be anything and fields just need to carry information.
    Private Function ReadFile(ByVal ftyp As eFileType, ByVal RowCounter As Integer, ByVal session_id As String, ByRef dst As dsSession) As Integer
        Dim PID As String = ""
        Dim fi As FileInfo
        Dim sFileDesc As String
        Dim j As String
        Dim SampleWeight As Double = NULL.Weight
        Dim SampleCount As Integer = 0
        Dim DupCount As Integer = 0
        Dim dt As Date
        Dim dtRecord As dsSession.SessionRecordDataTable = dst.SessionRecord

        ' Picks the pattern for the file type; any type not listed falls back to the general
        ' pattern.
        Dim rgx As Regex = Me.m_rgx_SDCard
        Select Case ftyp
            Case eFileType.general
                sFileDesc = "List"
                rgx = m_rgx_general
            Case eFileType.movement
                sFileDesc = "Movement"
                rgx = m_rgx_Movement
            Case eFileType.NLIS
                sFileDesc = "NLIS Transfer"
                rgx = m_rgx_NLISImport
            Case eFileType.sdcard
                sFileDesc = "Allflex SDCard"
                rgx = m_rgx_SDCard
            Case Else
                sFileDesc = "Unknown"
                rgx = m_rgx_general
        End Select
        sFileDesc &= " file: "

        Dim sr As StreamReader = Nothing
        fi = Nothing

        Try
            fi = New FileInfo(session_id)
            sr = New StreamReader(session_id, False)

            Message.StatusMessage("Importing " & sFileDesc & fi.Name & "...")

            Do Until sr.EndOfStream()

                ' Trimming first lets the anchored patterns ignore leading and trailing
                ' whitespace.
                j = sr.ReadLine().Trim()

                If rgx.IsMatch(j) Then
                    ' Only lines that match the pattern and for which getCaptures returns True
                    ' become rows.
                    If getCaptures(j, rgx, PID, dt) Then


                        If ftyp = eFileType.general Then
                            ' For list files, a date found anywhere in the line replaces dt when
                            ' it parses, and dt is left unchanged otherwise.
                            findDate(j, dt)
                        End If

                        Dim drw As dsSession.SessionRecordRow
                        ' Each row is numbered SampleCount + 1, so accepted rows get 1, 2, 3 in
                        ' order; a Nothing result is counted in DupCount and uses no number.
                        drw = dtRecord.AddSessionRecordRow(fi.Name, PID, SampleCount + 1, SampleWeight, dt, "", "", "", "", "")
                        If drw Is Nothing Then
                            DupCount += 1
                        Else
                            SampleCount += 1
                        End If

                        ' Progress counts both accepted and rejected rows against the row estimate
                        ' from testFile.
                        Message.StatusMessage("Importing progress: " & ((SampleCount + DupCount) / RowCounter).ToString("P"))
                    End If
                Else
                    Message.StatusMessage("skip: " & j)
                End If

            Loop
        Catch ex As Exception
            MsgBox("Error in ReadFile():" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        Finally
            If Not IsNothing(sr) Then
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
            ' This total includes rejected rows, whereas the function returns only SampleCount.
            Me.Message.StatusMessage("Imported " & (SampleCount + DupCount).ToString & " " & sFileDesc & fi.Name & " recs.")
        End Try

        Return SampleCount
    End Function

    ''' <summary>
    ''' Skips the first line, then splits each line on commas and reads the date from field 0 and
    ''' the ID from field 1. Rows are numbered n + 1, so the first data row gets 2. Unlike the NLIS
    ''' reader, any row that fails to parse ends the whole loop through the outer Catch.
    ''' </summary>
    Private Function ReadMovementsFile(ByVal RowCounter As Integer, ByVal session_id As String, ByRef dst As dsSession) As Boolean
        Dim fi As New FileInfo(session_id)
        Dim eid As String
        Dim dtstr As String
        Dim dt As DateTime
        Dim n As Integer 'line counter

        Dim lin As String
        Dim flds() As String

        Dim sr As StreamReader = Nothing

        Try

            sr = New StreamReader(session_id, False)
            n = 0
            Message.StatusMessage("Importing " & fi.Name & "...")
            Do Until sr.EndOfStream
                lin = sr.ReadLine()
                If n > 0 Then
                    flds = lin.Split(",")
                    dtstr = flds(0)
                    dt = CDate(dtstr)
                    eid = flds(1)
                    dst.SessionRecord.AddSessionRecordRow(fi.Name, eid, n + 1, NULL.Weight, dt.Date, "", "", "", "", "")
                    Message.StatusMessage("Import progress: " & (n / RowCounter).ToString("P"))
                End If
                n += 1
            Loop
        Catch ex As Exception
            MsgBox(Me.GetType().Name & ".ReadMovementsFile() error: " & ex.Message)
        Finally
            If Not IsNothing(sr) Then
                sr.Close()
                sr.Dispose()
            End If
            ' The count shown is the table's total row count, not only the rows from this file.
            Message.StatusMessage("Finished. Imported " & dst.SessionRecord.Rows.Count.ToString & " movement recs from " & fi.Name & ".")
        End Try
    End Function

End Class
