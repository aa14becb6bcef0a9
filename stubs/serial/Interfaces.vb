' Stands in for the maker's serial-device library: the types the session plug-ins and their host share.

Namespace Devices.Interfaces

    Public Interface IDevice
        Enum eDev
            generic
            sessions
            AllFlex
        End Enum

        ' Callers compare states by their order.
        Enum eState
            open
            ready
            busy
            clearing_buffer
            receive
            reading
            reading_succeeded
            finish
        End Enum

        Property state As eState
        Property name As String
        ReadOnly Property isOpen As Boolean
        Sub Open()
        Sub Close()
        Sub Write(ByVal text As String)
        ''' <summary>Returns -1 when no byte is waiting.</summary>
        Function Read(ByRef data As Byte) As Integer
        Property cmd_readmem As String
        Property cmd_clearmem As String
        ''' <summary>Regular expression that the reader's memory lines fit.</summary>
        Property pattern As String
        ''' <summary>Milliseconds to wait between a write and the reply.</summary>
        Property writeRead_Delay As Integer
    End Interface

    ''' <summary>Implemented by the host that drives a session plug-in.</summary>
    Public Interface IMessage
        Function getSessionDevice() As commport
        ReadOnly Property buttonDelete As Button
        ReadOnly Property buttonDownload As Button
        Sub StatusMessage(ByVal text As String)
    End Interface

    Public Interface ISession
        Property Message As IMessage
        Function clearSession(ByVal session_id As String) As Boolean
        Function listSessions(ByRef count As Integer) As struct_SessionObj()
        Function setSession(ByVal session_id As String) As Boolean
        Function getSessionRecords(ByVal session_id As String, ByRef dst As dsSession) As Integer
        Function connect() As Boolean
        Sub disConnect()
        ReadOnly Property isConnected As Boolean
        Function canClearSession(ByVal session_id As String) As Boolean
    End Interface

    Public Structure struct_SessionObj
        Public id As String
        Public name As String
        Public num As Integer
        Public nrecs As Integer
    End Structure

    ''' <summary>Marks a class as a session plug-in that the host lists by name and description.</summary>
    <AttributeUsage(AttributeTargets.Class)> Public Class sessionPluginAttribute
        Inherits Attribute

        Public ReadOnly name As String
        Public ReadOnly description As String
        Public ReadOnly device As IDevice.eDev
        Public ReadOnly flag As Boolean

        Public Sub New(ByVal name As String, ByVal description As String, ByVal device As IDevice.eDev, ByVal flag As Boolean)
            Me.name = name
            Me.description = description
            Me.device = device
            Me.flag = flag
        End Sub
    End Class

    Public Class NULL
        ''' <summary>Stands for "no weight".</summary>
        Public Const Weight As Double = -1
    End Class

    ''' <summary>The records a session download or import adds, one row per tag of a session.</summary>
    Public Class dsSession
        Inherits DataSet

        Public ReadOnly SessionRecord As New SessionRecordDataTable

        Public Sub New()
            Tables.Add(SessionRecord)
        End Sub

        Public Class SessionRecordDataTable
            Inherits DataTable

            Public Sub New()
                MyBase.New("SessionRecord")
                Columns.Add("session", GetType(String))
                Columns.Add("EID", GetType(String))
                Columns.Add("num", GetType(Integer))
                Columns.Add("weight", GetType(Double))
                Columns.Add("recdate", GetType(Date))
                Columns.Add("PIC", GetType(String))
                Columns.Add("text1", GetType(String))
                Columns.Add("text2", GetType(String))
                Columns.Add("text3", GetType(String))
                Columns.Add("text4", GetType(String))
                PrimaryKey = New DataColumn() {Columns("session"), Columns("EID")}
            End Sub

            ''' <summary>Returns Nothing, adding nothing, when the session already holds the tag.</summary>
            Public Function AddSessionRecordRow(ByVal session As String, ByVal EID As String, ByVal num As Integer, ByVal weight As Double, ByVal recdate As Date, ByVal PIC As String, ByVal text1 As String, ByVal text2 As String, ByVal text3 As String, ByVal text4 As String) As SessionRecordRow
                If Rows.Find(New Object() {session, EID}) IsNot Nothing Then Return Nothing
                Return CType(Rows.Add(session, EID, num, weight, recdate, PIC, text1, text2, text3, text4), SessionRecordRow)
            End Function

            Protected Overrides Function GetRowType() As Type
                Return GetType(SessionRecordRow)
            End Function

            Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
                Return New SessionRecordRow(builder)
            End Function
        End Class

        Public Class SessionRecordRow
            Inherits DataRow

            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub
        End Class
    End Class

End Namespace
