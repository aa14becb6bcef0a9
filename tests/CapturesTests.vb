Imports System.Text.RegularExpressions

Public Class CapturesTests
    ''' <summary>
    ''' MID is any three characters, then an optional space, 12 to 15 EID digits, then optionally
    ''' ",time" and then ",date". There are no count, weight or units groups.
    ''' </summary>
    Private ReadOnly rx As New Regex("(?<MID>.{3})\s?(?<EID>\d{12,15})(,(?<T>\d{1,2}:\d{2}))?(,(?<D>\d{1,2}/\d{1,2}/\d{4}))?")
    Private ReadOnly earlier As Date = #1/2/2020#

    Public Sub New()
        ' With en-AU, CDate reads 15/03/2024 as 15 March.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-AU")
    End Sub

    <Fact>
    Public Sub IdIsMidSpaceEidWithOrWithoutTheSpace()
        Dim a As String = "", b As String = "", dt As Date
        Assert.True(getCaptures("982000123456789", rx, a, dt))
        Assert.True(getCaptures("982 000123456789", rx, b, dt))
        Assert.Equal("982 000123456789", a)
        Assert.Equal(a, b)
    End Sub

    <Fact>
    Public Sub DateIsDWithTWhenPresentAndStaysWithoutD()
        Dim id As String = "", dt As Date = earlier
        getCaptures("982000123456789,10:20,15/03/2024", rx, id, dt)
        Assert.Equal(#3/15/2024 10:20:00 AM#, dt)
        getCaptures("982000123456789,16/03/2024", rx, id, dt)
        Assert.Equal(#3/16/2024#, dt)
        dt = earlier
        ' T matches but D does not, so getCaptures leaves dt at earlier.
        getCaptures("982000123456789,10:20", rx, id, dt)
        Assert.Equal(earlier, dt)
    End Sub

    <Fact>
    Public Sub LineThatDoesNotMatchChangesNothing()
        Dim id As String = "before", dt As Date = earlier
        ' There is no run of 12 digits, so the match fails.
        Assert.False(getCaptures("no tag here", rx, id, dt))
        Assert.Equal("before", id)
        Assert.Equal(earlier, dt)
    End Sub
End Class
