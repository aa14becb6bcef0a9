' Presents a reader's internal memory to the host as one session named "Memory"; the host's
' Message object supplies the serial device, the status output and the buttons. listSessions
' fetches the session device and relabels the host's buttons. getSessionRecords runs ReadMem,
' which sends the read command through sendCmd_ReadMem and then parses the returned lines into
' rows of the supplied dataset, while clearSession sends the clear command instead. The driver's
' state field acts as a gate: commands run only once it has reached ready, and it moves through
' busy, receive and finish while work is under way.
Imports System.Threading.Thread
Imports dalritix.IO.Serial
Imports dalritix.IO.Serial.Devices.Interfaces

<sessionPluginAttribute("AllFlex", "stick and panel readers", IDevice.eDev.sessions, False)> Partial Public Class session_AllFlex
    Implements ISession

    ''' <summary>
    ''' Host object that supplies the session device, status messages and the delete and download
    ''' buttons.
    ''' </summary>
    Private mobjMessage As IMessage
    ''' <summary>
    ''' Refetched from Message in listSessions, sendCmd_ClearMem and ReadMem; sendCmd_ReadMem uses
    ''' whatever ReadMem last stored here.
    ''' </summary>
    Private device As commport

    Public Property Message() As IMessage Implements ISession.Message
        Get
            Return mobjMessage
        End Get
        Set(ByVal value As IMessage)
            mobjMessage = value
        End Set
    End Property

    Public Sub New(ByRef objMsg As IMessage)
        mobjMessage = objMsg
    End Sub

#Region "ISession interface"
    Public Function clearSession(ByVal session_id As String) As Boolean Implements ISession.clearSession
        Return sendCmd_ClearMem()
    End Function

    Public Function listSessions(ByRef count As Integer) As struct_SessionObj() Implements ISession.listSessions
        ' s(1) allocates two elements, but only index 0 is filled, and count reports one session.
        Dim s(1) As struct_SessionObj
        s(0).name = "Memory"
        s(0).id = "0"
        s(0).num = 1
        count = 1
        Me.device = Message.getSessionDevice
        Message.buttonDelete.Enabled = True
        Message.buttonDelete.Text = "Clear Memory"
        Message.buttonDownload.Text = "Download Memory"
        Return s
    End Function

    Public Function setSession(ByVal session_id As String) As Boolean Implements ISession.setSession
        Return True
    End Function

    Public Function getSessionRecords(ByVal session_id As String, ByRef dst As dsSession) As Integer Implements ISession.getSessionRecords
        Return ReadMem(dst)
    End Function

    ''' <summary>
    ''' Returns True only after the clear command is written; in every other case the state is left
    ''' at ready and the result is False.
    ''' </summary>
    Private Function sendCmd_ClearMem() As Boolean
        Try
            Me.device = Message.getSessionDevice
            With Me.device.driver
                If Me.device.available AndAlso .state >= IDevice.eState.ready Then
                    .state = IDevice.eState.busy
                    Try
                        .Open()
                        .Write(.cmd_clearmem & vbCr)
                        Message.StatusMessage(.name & " memory has been cleared.")
                        ' don't need a delay for this non-transmitting session device
                        .state = IDevice.eState.ready
                        Return True
                    Catch ex As Exception
                        Message.StatusMessage("sendCmd_ClearMem(): error writing to device: " & ex.Message)
                        Me.device.statestring = "Error writing to device " & .name
                    End Try
                End If
                .state = IDevice.eState.ready
            End With
        Catch ex As Exception
            ' Errors such as a missing device are swallowed here and end in a False result.
            Exit Try
        End Try
        Return False
    End Function

    Private Function sendCmd_ReadMem() As Boolean
        Try
            With Me.device.driver
                ' Reading is allowed only from ready up to, but not including, finish, so a
                ' completed download is not restarted.
                If Me.device.available AndAlso .state >= IDevice.eState.ready And .state < IDevice.eState.finish Then
                    .state = IDevice.eState.busy
                    Try
                        If Not .isOpen Then .Open()
                        ' Discards stale bytes so that only the reply to this command is parsed; a
                        ' driver that is not Rs232 fails this cast, and the error is reported as a
                        ' write error.
                        CType(Me.device.driver, Rs232).clearInputStream()
                        .Write(.cmd_readmem & vbCr)
                        ' Waits twice the driver's write-read delay so the reply has begun
                        ' arriving before ReadMem starts reading.
                        Sleep(.writeRead_Delay * 2)
                        Application.DoEvents()
                        Message.StatusMessage(.name & ": sending memory transmit command.")
                        ' The state stays at busy rather than returning to ready, because ReadMem
                        ' proceeds only when the state is above ready.
                        Return True
                    Catch ex As Exception
                        Message.StatusMessage("sendCmd_ReadMem(): error writing to device. Use 'Restart' to re-initialize dev." & vbCrLf & ex.Message)
                        Me.device.statestring = "Error writing to device: " & .name
                    End Try
                End If
            End With
        Catch ex As Exception
            Exit Try
        End Try
        Return False
    End Function

    Private Function ReadMem(ByRef dst As dsSession) As Integer
        ' Static, so the last captured eid carries over between downloads.
        Static eid As String = ""
        Dim data As Byte
        Dim raw As String = ""
        Dim rec As dsSession.SessionRecordDataTable
        Dim index As Integer = 0
        Dim count As Integer
        Dim weight As Single
        Dim dts As DateTime
        Dim units As String = "kg"

        rec = dst.SessionRecord
        Me.device = Message.getSessionDevice
        ' -1 means the command could not be sent, which keeps it separate from 0 records read.
        If Not sendCmd_ReadMem() Then Return -1
        With Me.device
            Try
                If .available AndAlso .driver.state > IDevice.eState.ready Then
                    .driver.state = IDevice.eState.receive
                    raw = ""
                    Try
                        Dim rx As New Text.RegularExpressions.Regex(.driver.pattern, Text.RegularExpressions.RegexOptions.Compiled)
                        ' Read returns -1 once the buffer is empty, which ends the download.
                        While .driver.Read(data) <> -1 ' keep reading until nothing left in buffer
                            ' Printable bytes build up the line, and CR or LF completes it; other
                            ' control bytes are dropped. For example, bytes 65, 66, 13 give the
                            ' line "AB".
                            If data > 13 Then
                                raw &= Chr(data)
                            ElseIf data = 13 Or data = 10 Then
                                raw = raw.Trim
                                If rx.IsMatch(raw) Then
                                    ' getCaptures fills eid, count, weight, units and dts from the
                                    ' match, and a row is added only when it returns True; the
                                    ' row's timestamp is Now.
                                    If getCaptures(raw, rx, eid, count, weight, units, dts) Then
                                        .driver.state = IDevice.eState.finish
                                        ' index counts only the rows added in this call, so the
                                        ' records are numbered 1, 2, 3 and so on.
                                        If Not IsNothing(rec.AddSessionRecordRow("Memory 1", eid, index + 1, weight, Now, "", "", "", "", "")) Then index += 1
                                        ' The "* " prefix marks lines that were stored; a CR LF
                                        ' pair yields an empty second line, which the length check
                                        ' below skips.
                                        raw = "* " & raw
                                    End If
                                End If
                                If raw.Length > 1 Then
                                    Message.StatusMessage(raw)
                                End If
                                raw = ""
                            End If
                        End While
                    Catch ex As Exception
                        ' After a read error, rows that were already added stay in the table.
                        .driver.state = IDevice.eState.ready
                    End Try
                End If

                If rec.Rows.Count > 0 Then
                    ' rec.Rows.Count includes any rows that were in dst before this call, while
                    ' index counts only this call's additions.
                    Message.StatusMessage(.driver.name & ": Stored " & vbCrLf & rec.Rows.Count.ToString & " of " & index.ToString & " EID tags.")
                Else
                    Message.StatusMessage(.driver.name & ": nothing in memory to download.")
                End If
            Catch ex As Exception
                MsgBox("Error in ReadMem():" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            End Try
        End With

        ' Returns 0 when the device was unavailable or not in a receiving state.
        Return index
    End Function

#End Region

#Region "IDevice interface"
    ''' <summary>
    ''' The serial link is handled through the session device, so these connection members just
    ''' report success.
    ''' </summary>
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
#End Region

    Public Function canClearSession(ByVal session_id As String) As Boolean Implements ISession.canClearSession
        Return True
    End Function

End Class
