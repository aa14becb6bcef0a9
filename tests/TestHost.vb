' Plays the host: hands a plug-in its buttons and session device, keeps its status lines and
' answers its dialogs.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Parallel runs are off for the assembly, so only one test's forms are open when AnswerDialog
''' scans Application.OpenForms.
''' </summary>
Public Class TestHost
    Implements IMessage

    Public ReadOnly Status As New List(Of String)
    ''' <summary>
    ''' Nothing until StartReader, or a test, assigns it.
    ''' </summary>
    Public Device As commport
    Private ReadOnly m_delete As New Button, m_download As New Button

    Public Sub New()
        ' en-AU on the constructing thread lets the day-first dates in the test files parse as the
        ' tests expect.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-AU")
    End Sub

    Public Function getSessionDevice() As commport Implements IMessage.getSessionDevice
        Return Device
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
        Status.Add(text)
    End Sub

    ''' <summary>Clicks the button that pick names on the next modal dialog to open.</summary>
    Public Shared Sub AnswerDialog(ByVal pick As Func(Of Form, IButtonControl))
        ' A WinForms timer (it has Tick and Interval). Its ticks run on this thread's message
        ' loop, which a modal dialog keeps pumping, so it must be armed before the call that opens
        ' the dialog.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   ' Forms for which pick gives Nothing are skipped, and polling
                                   ' goes on every 100 ms until one matches.
                                   If f.Modal AndAlso pick(f) IsNot Nothing Then
                                       ' Stopped before the click so a later tick cannot click
                                       ' again.
                                       t.Stop()
                                       pick(f).PerformClick()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub

    ''' <summary>Starts the reader stand-in on a free loopback port, serving folder; Device reaches it.</summary>
    Public Function StartReader(ByVal folder As String) As ReaderStandIn
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Device = New commport(New Rs232("127.0.0.1", port) With {.name = "reader", .cmd_readmem = ReaderStandIn.ReadMemory,
                              .cmd_clearmem = ReaderStandIn.ClearMemory, .pattern = ReaderStandIn.RecordPattern, .writeRead_Delay = 50})
        Return New ReaderStandIn(port, folder)
    End Function

    Public Shared Function NewFolder(ByVal ParamArray files() As String) As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        ' Arguments alternate file name and content. A name may include a subfolder, which
        ' CreateDirectory makes.
        For i As Integer = 0 To files.Length - 1 Step 2
            Dim fn As String = IO.Path.Combine(dir, files(i))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(fn))
            IO.File.WriteAllText(fn, files(i + 1))
        Next
        Return dir
    End Function
End Class
