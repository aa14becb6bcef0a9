Imports System.Text.RegularExpressions

''' <summary>
''' Reads a tag record's named groups. The id is MID, one space, then EID, so a tag written with or
''' without the space gives the same id. The date is D, with T after it when the record has one.
''' </summary>
Module captures

    Public Function getCaptures(ByVal line As String, ByVal rx As Regex, ByRef id As String, ByRef dt As Date) As Boolean
        Dim count As Integer, weight As Single, units As String = ""
        Return getCaptures(line, rx, id, count, weight, units, dt)
    End Function

    ''' <summary>
    ''' Also reads COUNT, WEIGHT and UNITS where the pattern has them. Returns False, changing
    ''' nothing, when the line does not fit the pattern; a group the line lacks leaves its value.
    ''' </summary>
    Public Function getCaptures(ByVal line As String, ByVal rx As Regex, ByRef id As String, ByRef count As Integer, ByRef weight As Single, ByRef units As String, ByRef dt As Date) As Boolean
        Dim m As Match = rx.Match(line)
        If Not m.Success Then Return False

        id = m.Groups("MID").Value & " " & m.Groups("EID").Value
        If m.Groups("D").Success Then
            If m.Groups("T").Success Then
                dt = CDate(m.Groups("D").Value & " " & m.Groups("T").Value)
            Else
                dt = CDate(m.Groups("D").Value)
            End If
        End If
        If m.Groups("COUNT").Success Then count = CInt(m.Groups("COUNT").Value)
        If m.Groups("WEIGHT").Success Then weight = CSng(m.Groups("WEIGHT").Value)
        If m.Groups("UNITS").Success Then units = m.Groups("UNITS").Value
        Return True
    End Function

End Module
