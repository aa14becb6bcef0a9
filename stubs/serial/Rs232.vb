' Stands in for the maker's serial-device library: a serial line to a reader. No serial port can be
' opened here, so the bytes travel over a TCP connection to the reader stand-in (stubs/reader).
Imports System.Net.Sockets
Imports System.Text
Imports dalritix.IO.Serial.Devices.Interfaces

Public Class Rs232
    Implements IDevice

    Private ReadOnly m_host As String
    Private ReadOnly m_port As Integer
    Private m_client As TcpClient

    Public Property state As IDevice.eState = IDevice.eState.ready Implements IDevice.state
    Public Property name As String = "Rs232" Implements IDevice.name
    Public Property cmd_readmem As String = "" Implements IDevice.cmd_readmem
    Public Property cmd_clearmem As String = "" Implements IDevice.cmd_clearmem
    Public Property pattern As String = "" Implements IDevice.pattern
    Public Property writeRead_Delay As Integer = 100 Implements IDevice.writeRead_Delay

    Public Sub New(ByVal host As String, ByVal port As Integer)
        m_host = host
        m_port = port
    End Sub

    Public ReadOnly Property isOpen As Boolean Implements IDevice.isOpen
        Get
            Return m_client IsNot Nothing AndAlso m_client.Connected
        End Get
    End Property

    Public Sub Open() Implements IDevice.Open
        If Not isOpen Then m_client = New TcpClient(m_host, m_port)
    End Sub

    Public Sub Close() Implements IDevice.Close
        If m_client IsNot Nothing Then m_client.Close()
        m_client = Nothing
    End Sub

    Public Sub Write(ByVal text As String) Implements IDevice.Write
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        m_client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Public Function Read(ByRef data As Byte) As Integer Implements IDevice.Read
        If Not isOpen OrElse Not m_client.GetStream().DataAvailable Then Return -1
        Dim value As Integer = m_client.GetStream().ReadByte()
        If value >= 0 Then data = CByte(value)
        Return value
    End Function

    ''' <summary>Drops the input that is waiting.</summary>
    Public Sub clearInputStream()
        Dim data As Byte
        Do While Read(data) <> -1
        Loop
    End Sub
End Class
