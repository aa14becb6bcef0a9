' A device stand-in: plays a stick or panel reader and its data logger on 127.0.0.1:PORT, serving a
' folder. "F" lists the logger's files in FOLDER/C and FOLDER/D as X:\NAME.TXT lines, "G X:\NAME.TXT"
' sends that file's lines, ReadMemory sends the lines of FOLDER/MEMORY.TXT as loaded at start and
' ClearMemory empties that memory (the file stays). Commands end at CR; replies end lines with CRLF.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class ReaderStandIn
    Public Const ReadMemory As String = "READ"
    Public Const ClearMemory As String = "CLEAR"
    ''' <summary>The memory lines: a tag, then its weight and units when it was weighed.</summary>
    Public Const RecordPattern As String = "(?<MID>\d{3})\s?(?<EID>\d{12})(\s+(?<WEIGHT>\d+(\.\d+)?)\s*(?<UNITS>kg|lb)?)?"

    Private ReadOnly m_folder As String
    Private ReadOnly m_listener As TcpListener
    Private m_memory As String()

    Public Sub New(ByVal port As Integer, ByVal folder As String)
        m_folder = folder
        Dim memoryFile As String = Path.Combine(folder, "MEMORY.TXT")
        m_memory = If(File.Exists(memoryFile), File.ReadAllLines(memoryFile), New String() {})
        m_listener = New TcpListener(IPAddress.Loopback, port)
        m_listener.Start()
        Dim accepting As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        accepting.Start()
    End Sub

    Public Sub [Stop]()
        m_listener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim client As TcpClient = m_listener.AcceptTcpClient()
                Dim serving As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                serving.Start()
            Loop
        Catch ex As SocketException
            ' the listener was stopped
        End Try
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim command As New StringBuilder
            Try
                Dim b As Integer = stream.ReadByte()
                Do While b >= 0
                    If b = 13 Then
                        Dim reply As String = String.Concat(Answer(command.ToString()).Select(Function(line) line & vbCrLf))
                        Dim bytes As Byte() = Encoding.ASCII.GetBytes(reply)
                        stream.Write(bytes, 0, bytes.Length)
                        command.Clear()
                    ElseIf b <> 10 Then
                        command.Append(ChrW(b))
                    End If
                    b = stream.ReadByte()
                Loop
            Catch ex As IOException
                ' the plug-in closed the connection
            End Try
        End Using
    End Sub

    Private Function Answer(ByVal command As String) As String()
        SyncLock Me
            If command = "F" Then
                Return {"C", "D"}.Where(Function(store) Directory.Exists(Path.Combine(m_folder, store))) _
                    .SelectMany(Function(store) Directory.GetFiles(Path.Combine(m_folder, store)).Select(Function(fn) store & ":\" & Path.GetFileName(fn))).ToArray()
            ElseIf command.StartsWith("G ") AndAlso command.Length > 5 Then
                Dim fn As String = Path.Combine(m_folder, command.Substring(2, 1), command.Substring(5))
                If File.Exists(fn) Then Return File.ReadAllLines(fn)
            ElseIf command = ReadMemory Then
                Return m_memory
            ElseIf command = ClearMemory Then
                m_memory = New String() {}
            End If
            Return New String() {}
        End SyncLock
    End Function
End Class

Module Program
    ''' <summary>reader.exe PORT FOLDER</summary>
    Sub Main(ByVal args As String())
        Dim standIn As New ReaderStandIn(CInt(args(0)), args(1))
        Console.WriteLine("reader stand-in on 127.0.0.1:" & args(0) & ", serving " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
