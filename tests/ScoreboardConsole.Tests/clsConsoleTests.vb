' Drives clsConsole as the host does: handlers on DataReady and DataEvent, every byte through PassByte.
Public Class clsConsoleTests
    Private ReadOnly console As New clsConsole
    Private ReadOnly ready As New List(Of String())
    Private ReadOnly events As New List(Of String)

    Public Sub New()
        ' The clone keeps each recorded snapshot fixed even if clsConsole later changes or reuses
        ' the array it passes.
        AddHandler console.DataReady, Sub(fields) ready.Add(CType(fields.Clone(), String()))
        AddHandler console.DataEvent, Sub(name) events.Add(name & " while period " & console.Data_Fields(9))
    End Sub

    Private Sub Feed(text As String)
        For Each c As Char In text
            ' CByte throws OverflowException for any character above 255, so test text must stay
            ' within that range.
            console.PassByte(CByte(AscW(c)))
        Next
    End Sub

    Private Sub Send(packet As String)
        ' Character 2 opens a frame and character 3 closes it.
        Feed(ChrW(2) & packet & ChrW(3))
    End Sub

    <Fact>
    Public Sub WPacketSetsScoreFieldsOnlyWhenTheyChange()
        Send("WEAGLES    12 3HAWKS     10 2125H")
        ' An identical repeat raises no DataReady. Changing the final H to V raises one, and that
        ' V maps to "Guest".
        Send("WEAGLES    12 3HAWKS     10 2125H")
        Send("WEAGLES    12 3HAWKS     10 2125V")
        Assert.Equal(2, ready.Count)
        Assert.Equal({"EAGLES", "12", "3", "HAWKS", "10", "2", "125", "Home", "#", "#", "#"}, ready(0))
        Assert.Equal("Guest", ready(1)(7))
    End Sub

    <Fact>
    Public Sub GPacketSetsClockAndPeriodAndRaisesPeriodChanges()
        Send("G 045 1  ")
        Send("G1230 2  ")
        ' A blank period gives " " and an empty ordinal. Only the change from 1 to 2 raises an
        ' event.
        Send("G1230    ")
        Assert.Equal({":45", "1", "1st"}, ready(0).Skip(8))
        Assert.Equal({"12:30", "2", "2nd"}, ready(1).Skip(8))
        Assert.Equal({"12:30", " ", ""}, ready(2).Skip(8))
        ' The name and score fields still show values from before any W packet.
        Assert.Equal({"HOME#", "#"}, ready(0).Take(2))
        Assert.Equal({"2ndPeriodStarted_FPwrestling while period 1"}, events)
    End Sub

    <Fact>
    Public Sub FramingDropsStrayBytesAndShortPackets()
        ' A close byte with no open byte, and the noise after it, produce nothing.
        Feed(ChrW(3) & "noise")
        ' Each of these packets is one character short, so neither raises DataReady.
        Send("WEAGLES    12 3HAWKS     10 2125")
        Send("G 045 1 ")
        Assert.Empty(ready)
        ' The extra text after the final H does not change the eight fields checked below.
        Send("WEAGLES    12 3HAWKS     10 2125H" & "past the 37th byte")
        Assert.Single(ready)
        Assert.Equal({"EAGLES", "12", "3", "HAWKS", "10", "2", "125", "Home"}, ready(0).Take(8))
        Assert.Empty(events)
    End Sub
End Class
