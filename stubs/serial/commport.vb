' Stands in for the maker's serial-device library: the session device that a host hands the plug-ins.
Imports dalritix.IO.Serial.Devices.Interfaces

Public Class commport
    Public driver As IDevice
    ''' <summary>Error text that the plug-ins leave for the host.</summary>
    Public statestring As String = ""

    Public Sub New(ByVal driver As IDevice)
        Me.driver = driver
    End Sub

    Public ReadOnly Property available As Boolean
        Get
            Return driver IsNot Nothing
        End Get
    End Property
End Class
