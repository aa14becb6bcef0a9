' A short example host: lists the session plug-ins, creates the chosen one with this window as its
' IMessage and drives it through ISession. Usage: example.exe HOST PORT, where the reader stand-in listens.
Public Class HostForm
    Inherits Form
    Implements IMessage

    ''' <summary>
    ''' One device over a TCP-backed Rs232 to HOST:PORT; each plug-in created later gets this same
    ''' object through getSessionDevice.
    ''' </summary>
    Private ReadOnly m_device As commport
    ''' <summary>
    ''' Kept parallel to the items of m_plugins, because item i of the combo box is added with type
    ''' i and ChoosePlugin relies on that.
    ''' </summary>
    Private ReadOnly m_types As New List(Of Type)
    Private m_records As New dsSession
    Private m_session As ISession
    ''' <summary>
    ''' listSessions may return more entries than its count. Only the first count entries are shown,
    ''' so list index i maps to m_sessions(i).
    ''' </summary>
    Private m_sessions As struct_SessionObj()

    Private ReadOnly m_plugins As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 320}
    Private ReadOnly m_list As New Button With {.Text = "List"}
    Private ReadOnly m_download As New Button With {.AutoSize = True}
    Private ReadOnly m_delete As New Button With {.AutoSize = True}
    Private ReadOnly m_sessionList As New ListBox With {.Dock = DockStyle.Top}
    Private ReadOnly m_grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True}
    Private ReadOnly m_status As New ListBox With {.Dock = DockStyle.Bottom, .Height = 160}

    Public Sub New(ByVal host As String, ByVal port As Integer)
        m_device = New commport(New Rs232(host, port) With {.name = "reader", .cmd_readmem = reader.ReaderStandIn.ReadMemory,
                                .cmd_clearmem = reader.ReaderStandIn.ClearMemory, .pattern = reader.ReaderStandIn.RecordPattern})
        Text = "Session plug-ins"
        Size = New Size(820, 640)
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        bar.Controls.AddRange(New Control() {m_plugins, m_list, m_download, m_delete})
        ' WinForms docks from the last-added control back to the first. So bar takes the top, the
        ' session list sits below it, the status box takes the bottom and the grid fills the rest.
        Controls.AddRange(New Control() {m_grid, m_status, m_sessionList, bar})

        ' Lists each type in the named assembly that carries sessionPluginAttribute, shown as
        ' "name: description".
        For Each t As Type In Reflection.Assembly.Load("dalritixIOSerialDevicesControlSe").GetTypes()
            Dim plugin = CType(Attribute.GetCustomAttribute(t, GetType(sessionPluginAttribute)), sessionPluginAttribute)
            If plugin IsNot Nothing Then
                m_types.Add(t)
                m_plugins.Items.Add(plugin.name & ": " & plugin.description)
            End If
        Next
        AddHandler m_plugins.SelectedIndexChanged, AddressOf ChoosePlugin
        AddHandler m_list.Click, AddressOf ListSessions
        AddHandler m_download.Click, AddressOf Download
        ' Asks canClearSession first. With no session selected, the id passed is the empty string
        ' from SessionId.
        AddHandler m_delete.Click, Sub() If m_session.canClearSession(SessionId()) Then StatusMessage("clearSession: " & m_session.clearSession(SessionId()))
        ' Raises SelectedIndexChanged, so ChoosePlugin creates m_session before any button is
        ' clicked. If no plug-in type was found, index 0 is out of range and this throws.
        m_plugins.SelectedIndex = 0
    End Sub

    Private Sub ChoosePlugin(ByVal sender As Object, ByVal e As EventArgs)
        m_session = CType(Activator.CreateInstance(m_types(m_plugins.SelectedIndex), New Object() {Me}), ISession)
        m_sessionList.Items.Clear()
        m_sessions = New struct_SessionObj() {}
        ' Labels and enabled state are restored here because plug-ins may change both buttons
        ' through IMessage.
        m_download.Text = "Download" : m_download.Enabled = True
        m_delete.Text = "Delete" : m_delete.Enabled = True
    End Sub

    Private Sub ListSessions(ByVal sender As Object, ByVal e As EventArgs)
        Dim count As Integer
        m_sessions = m_session.listSessions(count)
        m_sessionList.Items.Clear()
        For i As Integer = 0 To count - 1
            m_sessionList.Items.Add(m_sessions(i).name)
        Next
        If count > 0 Then m_sessionList.SelectedIndex = 0
    End Sub

    Private Sub Download(ByVal sender As Object, ByVal e As EventArgs)
        StatusMessage("getSessionRecords: " & m_session.getSessionRecords(SessionId(), m_records))
        ' Clearing the binding first makes the grid bind afresh, since the same SessionRecord
        ' table is assigned each time.
        m_grid.DataSource = Nothing
        m_grid.DataSource = m_records.SessionRecord
    End Sub

    Private Function SessionId() As String
        If m_sessionList.SelectedIndex < 0 Then Return ""
        Return m_sessions(m_sessionList.SelectedIndex).id
    End Function

    Public Function getSessionDevice() As commport Implements IMessage.getSessionDevice
        Return m_device
    End Function

    Public ReadOnly Property buttonDelete As Button Implements IMessage.buttonDelete
        Get
            Return m_delete
        End Get
    End Property

    Public ReadOnly Property buttonDownload As Button Implements IMessage.buttonDownload
        Get
            Return m_download
        End Get
    End Property

    Public Sub StatusMessage(ByVal text As String) Implements IMessage.StatusMessage
        ' Items.Add returns the new item's index, so setting TopIndex to it scrolls the newest
        ' line into view.
        m_status.TopIndex = m_status.Items.Add(text)
        Console.WriteLine(text)
    End Sub
End Class

Module Program
    Sub Main(ByVal args As String())
        ' Expects host then port. With fewer arguments, or a port that is not a number, this
        ' throws before the form opens.
        Application.Run(New HostForm(args(0), CInt(args(1))))
    End Sub
End Module
