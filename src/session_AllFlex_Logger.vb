' Lists and downloads data-logger files from an AllFlex panel reader over a serial port, as a
' session plugin. listSessions must run first. It sends the file-list command, asks the user which
' memory store to use, and fills the private mSessions table from reply lines whose drive letter
' matches. getSessionRecords then looks up the chosen id in that table, sends the read-back
' command, keeps reply lines that look like tag records and adds them to the caller's dsSession
' dataset. Both methods share the device field and the driver state, and the remaining ISession
' members do no device work.
Imports dalritix.IO.Serial.Devices.Interfaces

<sessionPlugin("AllFlex_Logger", "panel reader data logger", IDevice.eDev.AllFlex, False)> _
Partial Public Class session_AllFlex_Logger : Implements ISession

    ''' <summary>
    ''' mSessionCount holds how many entries of mSessions are filled, and getSessionRecords searches
    ''' only that many.
    ''' </summary>
    Dim mobjMessage As IMessage, mSessionCount As Integer
    ''' <summary>
    ''' Files found by the last listSessions call. This table is emptied and rebuilt on each
    ''' listing.
    ''' </summary>
    Dim mSessions(0) As struct_SessionObj
    ''' <summary>
    ''' Drive letter whose files are listed. getDataLoggerMemoryStore sets it to D or C before each
    ''' listing, and it is compared case-insensitively.
    ''' </summary>
    Dim msDrive As String = "D"

    Public Property Message() As IMessage Implements ISession.Message
        Get
            Return mobjMessage
        End Get
        Set(ByVal Value As IMessage)
            mobjMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the host message object, which supplies the session device, status line and buttons
    ''' used by the listing and download methods.
    ''' </summary>
    Public Sub New(ByRef objMsg As IMessage)
        mobjMessage = objMsg
    End Sub

    ''' <summary>
    ''' Any dialog result other than Yes, including closing the dialog, selects drive C. The form is
    ''' disposed once the choice has been read.
    ''' </summary>
    Private Sub getDataLoggerMemoryStore()
        Dim objForm As New selectStore()    ' ask the user which memory store to read
        If objForm.ShowDialog() = DialogResult.Yes Then
            msDrive = "D"
        Else
            msDrive = "C"
        End If
        objForm.Dispose() : objForm = Nothing
    End Sub

    ''' <summary>
    ''' Reports success without sending anything to the reader.
    ''' </summary>
    Public Function clearSession(ByVal session_id As String) As Boolean Implements ISession.clearSession
        Return True
    End Function

    ''' <summary>
    ''' Returns one entry per listed file on the chosen drive, numbered from 1 in reply order, and
    ''' count receives the same number. If no file matches, the returned array still holds one
    ''' default entry, while the internal table stays empty.
    ''' </summary>
    Public Function listSessions(ByRef count As Integer) As struct_SessionObj() Implements ISession.listSessions
        Dim lstSessions() As struct_SessionObj, int8 As Byte
        Dim sTemp As String

        lstSessions = New struct_SessionObj(0) {}
        mSessionCount = 0
        ' Clearing the table first means getSessionRecords cannot find files from an earlier
        ' listing or from the other drive.
        mSessions = Nothing

        Me.device = Me.Message.getSessionDevice()    ' get the session device
        Me.Message.buttonDelete.Enabled = True

        Try

            With Me.device.driver  ' get a reference to the device

                If .state >= IDevice.eState.open Then

                    .state = IDevice.eState.clearing_buffer

                    Try
                        Me.Message.StatusMessage(.name & ": getting list of files.")

                        Dim objRegExp As New System.Text.RegularExpressions.Regex("(?<FILE>(?<DRIVE>.):\S+\.TXT)", System.Text.RegularExpressions.RegexOptions.ExplicitCapture Or System.Text.RegularExpressions.RegexOptions.Compiled)
                        Dim objMatchGroups As System.Text.RegularExpressions.GroupCollection = Nothing
                        Dim iDRIVE As Integer

                        ' The port is closed and reopened before F is sent, and the sleep gives
                        ' the reader time to answer before any reading starts.
                        .Close()
                        If Not .isOpen Then .Open()
                        .Write("F" & vbCr)
                        Threading.Thread.Sleep(.writeRead_Delay)

                        Application.DoEvents()

                        ' The store dialog appears after F has been sent, so the reply waits in
                        ' the input while the user chooses. The chosen letter then filters the
                        ' lines read below.
                        Call getDataLoggerMemoryStore()     'select the flash memory store

                        .state = IDevice.eState.reading


                        count = 0
                        sTemp = ""
                        ' Reads bytes until Read returns -1. Bytes above 13 build the current
                        ' line, LF or CR ends it, and bytes 0 to 12 other than LF are dropped.
                        ' Example: "D:\LOG1.TXT" then CR matches with DRIVE = D, so with msDrive D
                        ' it becomes entry 1, while "C:\LOG2.TXT" is skipped. The whole trimmed
                        ' line becomes the id, not just the FILE group.
                        Do While .Read(int8) <> -1
                            If int8 > 13 Then
                                sTemp &= Chr(int8)
                            Else
                                If int8 = 10 Or int8 = 13 Then
                                    sTemp = sTemp.Trim()
                                    If objRegExp.IsMatch(sTemp) Then
                                        'need to check for specific drive letter else add in size of new array
                                        objMatchGroups = objRegExp.Match(sTemp).Groups
                                        iDRIVE = objRegExp.GroupNumberFromName("DRIVE")
                                        If objMatchGroups(iDRIVE).Captures(0).Value.ToUpper() = msDrive.ToUpper Then
                                            count += 1
                                            ReDim Preserve lstSessions(count - 1)
                                            With lstSessions(count - 1)
                                                .id = sTemp.Trim()
                                                .name = "File: " & .id
                                                .num = count
                                            End With
                                            mSessionCount = count
                                            ' mSessions mirrors lstSessions, but its name is the
                                            ' bare id, which getSessionRecords puts into the G
                                            ' command.
                                            ReDim Preserve mSessions(mSessionCount - 1)
                                            With mSessions(mSessionCount - 1)
                                                .id = sTemp.Trim()
                                                .name = .id
                                                .num = count
                                            End With
                                            ' The state reaches reading_succeeded only if at least
                                            ' one file matched, and it is reset to open below
                                            ' either way.
                                            .state = IDevice.eState.reading_succeeded
                                        End If
                                    End If
                                    sTemp = ""
                                End If
                            End If
                        Loop
                        ' A last line with no CR or LF is still in sTemp when reading ends, so it
                        ' goes through the same drive check.
                        If objRegExp.IsMatch(sTemp) Then
                            ' need to check for specific drive letter else add in size of new array
                            objMatchGroups = objRegExp.Match(sTemp).Groups
                            iDRIVE = objRegExp.GroupNumberFromName("DRIVE")
                            If objMatchGroups(iDRIVE).Captures(0).Value.ToUpper() = msDrive.ToUpper Then
                                count += 1
                                ReDim Preserve lstSessions(count - 1)
                                With lstSessions(count - 1)
                                    .id = sTemp.Trim()
                                    .name = "File: " & .id
                                    .num = count
                                End With
                                mSessionCount = count
                                ReDim Preserve mSessions(mSessionCount - 1)
                                With mSessions(mSessionCount - 1)
                                    .id = sTemp.Trim()
                                    .name = .id
                                    .num = count
                                End With
                                .state = IDevice.eState.reading_succeeded
                            End If
                        End If

                    Catch
                        .state = IDevice.eState.open
                    End Try

                End If

                ' This runs whether or not the listing was attempted, so a driver that started
                ' below open is also marked open here.
                .state = IDevice.eState.open

            End With

        Catch oEX As Exception
            ' Errors inside the With block are only shown to the user, and the method still
            ' returns whatever it collected.
            MsgBox(oEX.Message)
        End Try

        ' The delete button enabled at the start ends up disabled on every path, including after
        ' an error.
        Me.Message.buttonDelete.Text = "Delete File"
        Me.Message.buttonDelete.Enabled = False

        Me.Message.buttonDownload.Text = "Download File"

        Return lstSessions

    End Function

    ''' <summary>
    ''' Always reports success; the file to read is chosen by the id passed to getSessionRecords.
    ''' </summary>
    Public Function setSession(ByVal session_id As String) As Boolean Implements ISession.setSession
        ' this method establishes the current session
        Return True
    End Function

    ''' <summary>
    ''' Downloads one listed file into dst and returns how many rows were new. It sends G with the
    ''' file name, reads the reply in three timed passes and keeps lines matching the record
    ''' pattern. It then parses each kept line with getCaptures and adds a row.
    ''' </summary>
    Public Function getSessionRecords(ByVal session_id As String, ByRef dst As dsSession) As Integer Implements ISession.getSessionRecords

        ' Static, so the tag id from the last parsed record survives between calls and is passed
        ' to getCaptures for every record.
        Static sID As String = ""
        Dim mInt8 As Byte = 0
        Dim mList As New ArrayList(2000), sTXT As String = "", mWriteCommand As String

        Dim objDataRow As dsSession.SessionRecordRow
        Dim dtRecord As dsSession.SessionRecordDataTable
        Dim mSessionDate As DateTime
        Dim iSessionIndex As Integer = -1, sSessionName As String = ""

        Dim iDup As Integer = 0, iNew As Integer = 0
        Dim intI As Integer

        ' Start value for the record time given to getCaptures. This literal has no date, so its
        ' date part is the DateTime minimum date.
        mSessionDate = #12:00:00 AM#
        dtRecord = dst.SessionRecord
        ' A record needs three characters (MID), an optional space and 12 to 15 digits (EID).
        ' These may be followed by two comma fields, a time and a date. Example: "ABC
        ' 123456789012" matches with EID 123456789012 and no time or date. The pattern is not
        ' anchored, so a match anywhere in the line is enough.
        Dim objRegExp As New System.Text.RegularExpressions.Regex("(?<MID>.{3})\s?(?<EID>\d{12,15})(,\S+,\S+,(?<T>\d{1,2}:\d{1,2}:\d{1,2}),(?<D>\d{1,2}\/\d{1,2}\/\d{2,4}))?", System.Text.RegularExpressions.RegexOptions.ExplicitCapture Or System.Text.RegularExpressions.RegexOptions.Compiled)

        For intI = 0 To Me.mSessionCount - 1
            If Me.mSessions(intI).id.Equals(session_id) Then
                iSessionIndex = intI
                Exit For
            End If
        Next
        ' The id must come from the last listing; otherwise nothing is sent and 0 is returned.
        If (iSessionIndex = -1) Then
            ' we don't have a session named like this one
            Me.Message.StatusMessage(Me.device.driver.name & ": can't find the data logger session " & session_id & " file.")
            Return 0
        End If

        sSessionName = mSessions(iSessionIndex).name
        ' The G command ends with CR LF, whereas the F listing command ends with CR alone.
        mWriteCommand = "G " & sSessionName & vbCrLf    ' readback the file

        Me.Message.StatusMessage(Me.device.driver.name & ": retrieving file " & sSessionName & " records...")

        ' download the session from the data logger . . . 
        Try

            With Me.device      ' get a reference to the comport

                ' If the device is unavailable or below open, nothing is read and the insert loop
                ' below adds no rows.
                If .available Then

                    If .driver.state >= IDevice.eState.open Then

                        .driver.state = IDevice.eState.reading

                        Try

                            If Not .driver.isOpen Then .driver.Open()
                            ' Pending input is discarded before the command is written. The cast
                            ' throws for a driver that is not Rs232, and the catch below then sets
                            ' the state back to open.
                            DirectCast(.driver, Rs232).clearInputStream()
                            .driver.Write(mWriteCommand)

                            Dim i As Integer
                            ' Three passes, each after a writeRead_Delay pause, let a reply slower
                            ' than one delay still be read. Each pass ends when Read returns -1.
                            For i = 0 To 2

                                Threading.Thread.Sleep(.driver.writeRead_Delay)

                                Do While (.driver.Read(mInt8) <> -1)

                                    ' Only zero bytes are dropped here, unlike the listing reader,
                                    ' so tabs and other control bytes stay in the line.
                                    If mInt8 <> 10 And mInt8 <> 13 Then
                                        If mInt8 > 0 Then sTXT &= Chr(mInt8)
                                    Else
                                        sTXT = sTXT.Trim()
                                        If sTXT.Length > 0 Then
                                            ' check format of records
                                            If objRegExp.IsMatch(sTXT) Then
                                                ' good record
                                                .driver.state = IDevice.eState.reading_succeeded
                                                mList.Add(sTXT)
                                            Else
                                                Me.Message.StatusMessage("skip: " & sTXT)
                                            End If
                                            sTXT = ""
                                        End If
                                    End If

                                Loop

                            Next i

                            ' A final line with no terminator is already whole in sTXT.
                            sTXT = sTXT.Trim()
                            If sTXT.Length > 0 Then
                                If objRegExp.IsMatch(sTXT) Then
                                    ' good record
                                    .driver.state = IDevice.eState.reading_succeeded
                                    mList.Add(sTXT)
                                    Me.Message.StatusMessage("* " & (mList.Count - 1).ToString() & ") " & sTXT)
                                Else
                                    Me.Message.StatusMessage("* skip: " & sTXT)
                                End If
                                sTXT = ""
                            End If

                        Catch ex As Exception
                            ' On a read failure the state returns to open, but lines already
                            ' collected in mList are still inserted below.
                            .driver.state = IDevice.eState.open
                        End Try
                    End If

                End If
            End With


            ' insert records into database DST
            For intI = 0 To mList.Count - 1
                sTXT = mList(intI).ToString()
                ' Only lines that getCaptures accepts produce a row, using the sID and
                ' mSessionDate it was given.
                If getCaptures(sTXT, objRegExp, sID, mSessionDate) Then
                    ' okay we have data

                    ' get and insert the insert into the transaction database
                    objDataRow = dtRecord.AddSessionRecordRow(sSessionName, sID, (iNew + 1), NULL.Weight, mSessionDate, "", "", "", "", "")
                    ' A Nothing return counts as a duplicate. The sequence argument is iNew + 1,
                    ' so new rows are numbered 1, 2, 3 in download order and duplicates use no
                    ' number.
                    If IsNothing(objDataRow) Then
                        ' duplicate (or no) record
                        iDup += 1
                    Else
                        ' new record
                        iNew += 1
                    End If
                    mList.Add(sTXT)

                    Me.Message.StatusMessage("new=" & iNew.ToString() & ", dup=" & iDup.ToString() & ", tot=" & (iDup + iNew).ToString() & " [" & sID & "," & mSessionDate.ToString() & "]")
                End If
            Next
            Me.Message.StatusMessage(sSessionName & " -> read: " & (iDup + iNew).ToString() & ", new:" & iNew.ToString() & " added.")

        Catch ex As Exception
            MsgBox("Error in getSessionRecords():" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try

        ' clear temporary array list of downloaded records
        mList.Clear()
        mList = Nothing

        GC.Collect()

        ' Only new rows count toward the result; duplicates appear only in the status messages.
        Return iNew

    End Function

    ''' <summary>
    ''' Always true without touching the port; the listing and download methods open the port
    ''' themselves when needed.
    ''' </summary>
    Public Function connect() As Boolean Implements ISession.connect
        Return True
    End Function

    Public Sub disConnect() Implements ISession.disConnect
    End Sub

    ''' <summary>
    ''' Session device taken from the message object by listSessions. getSessionRecords relies on
    ''' that listing having set it.
    ''' </summary>
    Private device As commport

    Public ReadOnly Property isConnected() As Boolean Implements ISession.isConnected
        Get
            ' Reports connected whatever the port state.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Clearing is never offered for any file.
    ''' </summary>
    Public Function canClearSession(ByVal session_id As String) As Boolean Implements ISession.canClearSession
        Return False
    End Function

End Class
