' Turns a serial byte stream from a scoreboard console into wrestling scoreboard text fields and
' period-start events. Callers feed bytes one at a time to PassByte, which buffers everything from
' an STX to an ETX. ValidatePacket then trims the buffer at the last ETX, and ParsePacket decodes
' it by its type byte. A 'W' packet fills slots 0 to 7 of the shared Data_Fields array and a 'G'
' packet fills slots 8 to 10. Each raises DataReady only when its own slots change, and a period
' change may also raise DataEvent with one of the names in AvailableDataEvents.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.Ports
Imports vb = Microsoft.VisualBasic
Public Class clsConsole
    ''' <summary>
    ''' Index 0 holds STX and data can fill up to index 37, leaving 38 for ETX.
    ''' </summary>
    Private myBytes() As Byte = New Byte(38) {}  'Fairplay wrestling uses 39 bytes
    Public Event DataReady(ByVal Data_Fields() As String)   'Update Feed Class whenever data available
    Public Event DataEvent(ByVal EventDescription As String)
    Private rs As ReadState
    ''' <summary>
    ''' &amp;HFF marks that no STX has arrived yet, so PassByte can drop an ETX that has no start.
    ''' </summary>
    Private iNextBytePos As Integer = &HFF   'initialize to an unused value
    Const STX As Integer = &H2  'start packet
    Const ETX As Integer = &H3  'end packet

    Public SerialBaudRate As Integer = 9600
    Public mySerialPortInfo As SerialPortInfo
    Public ConsoleDescription As String = "Fairplay_Wrestling_20211028"
    'Home Team Name/Score_Guest Team Name/Score_Weight Class_Game Clock_Period_Period Text 
    Public Data_Fields() As String = {"HOME#", "#", "#", "GUEST#", "#", "#", "#", "#", "#", "#", "#"}
    ''' <summary>
    ''' The bracketed number in each name is that field's index in Data_Fields; the constructor
    ''' checks that both arrays have the same length.
    ''' </summary>
    Public AvailableDataFields() As String = {"HomeName[0]", "HomeTeamScore[1]", "HomeMatchScore[2]", "GuestName[3]", "GuestTeamScore[4]", "GuestMatchScore[5]", "WeightClass[6]", "Advantage[7]", "GameClock[8]", "Period[9]", "PeriodText[10]"}
    ''' <summary>
    ''' These strings are exactly the ones ParsePacket passes to DataEvent when the period changes.
    ''' </summary>
    Public AvailableDataEvents() As String = {"1stPeriodStarted_FPwrestling", "2ndPeriodStarted_FPwrestling", "3rdPeriodStarted_FPwrestling", "4thPeriodStarted_FPwrestling", "5thPeriodStarted_FPwrestling", "6thPeriodStarted_FPwrestling", "7thPeriodStarted_FPwrestling", "8thPeriodStarted_FPwrestling", "9thPeriodStarted_FPwrestling"}
    Private myINI As Boolean
    Enum ReadState
        Created
        StartFound
        InPacket
        EndReached
    End Enum
    ''' <summary>
    ''' Serial settings kept as enum members; nothing in this class opens a port.
    ''' </summary>
    Enum SerialPortInfo
        _Baud = 9600
        _DataBits = 8
        _Parity = 0
        _StopBit = 1
        _FlowCntrl = 0
    End Enum
    Sub New()
        ' A mismatch only shows a critical message box; construction still completes.
        If Data_Fields.Length <> AvailableDataFields.Length Then
            MsgBox("Console Serial Data Error: Data Field Length does not equal available field length", vb.MsgBoxStyle.Critical Or vb.MsgBoxStyle.OkOnly, "Length Mismatch")
        End If
    End Sub
    ''' <summary>
    ''' Plain flag stored in myINI; no parsing step here checks it.
    ''' </summary>
    Public Property Initialized() As Boolean
        Get
            Return myINI
        End Get
        Set(ByVal value As Boolean)
            myINI = value
        End Set
    End Property
    ''' <summary>
    ''' Packet state machine: STX always restarts the buffer, even mid-packet, so a broken packet is
    ''' discarded at the next start.
    ''' </summary>
    Public Sub PassByte(ByVal bPass As Byte)
        Select Case bPass
            Case STX    'start of packet
                rs = ReadState.StartFound
                ' ReDim without Preserve clears old bytes, so leftovers from a longer previous
                ' packet cannot leak in.
                ReDim myBytes(38)
                myBytes(0) = bPass  'put in array
                rs = ReadState.InPacket
                iNextBytePos = 1    'begin passing data on next data byte
            Case ETX    'end of packet
                If iNextBytePos = &HFF Then
                    Exit Sub    'etx without stx
                End If
                ' ETX goes at the current position, so for STX, 'G' and nine data bytes it lands
                ' at index 11.
                myBytes(iNextBytePos) = bPass    'put in array
                rs = ReadState.EndReached
                ValidatePacket(myBytes)
            Case Else   'data to put in packet
                ' Bytes are kept only while inside a packet and before index 38; extra bytes are
                ' dropped, and bytes after ETX are ignored until the next STX.
                If rs = ReadState.InPacket And rs <> ReadState.EndReached And iNextBytePos <> 38 Then
                    myBytes(iNextBytePos) = bPass    'put in array
                    iNextBytePos += 1
                End If
        End Select
    End Sub
    Private Sub ValidatePacket(ByVal b() As Byte)
        ' The last ETX marks the packet end; the copy b2 is sized ETXByte + 1 so its Length tells
        ' ParsePacket how many bytes arrived.
        Dim ETXByte As Integer = Array.FindLastIndex(b, AddressOf ETXFound)
        Dim ii As Integer
        Dim b2() As Byte = New Byte(ETXByte) {}
        ' Requires at least the type byte between STX and ETX; for example STX 'W' ETX puts ETX at
        ' 2, which passes here but fails ParsePacket's length check.
        If ETXByte > 1 Then
            For ii = 0 To ETXByte
                b2(ii) = b(ii)
            Next
            ParsePacket(b2)
        End If
        Exit Sub
    End Sub
    Private Function ETXFound(ByVal b As Byte) As Boolean
        If b = ETX Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub ParsePacket(ByVal b() As Byte)
        ' Every slot starts as an empty string, so a field left unset by a failed conversion
        ' compares and publishes as "".
        Dim strData(Data_Fields.Length - 1) As String
        Dim i As Integer
        For i = 0 To strData.Length - 1
            strData(i) = ""   'initialize so we don't put in nothing and error out
        Next i
        ' Byte 1 selects the packet layout; unknown types are ignored.
        Dim iPacketType As Byte = b(1)
        Select Case iPacketType
            Case Asc("W"), Asc("w")
                ' Length 35 means ETX at index 34 or later, covering data through byte 33.
                If b.Length < 35 Then Exit Sub
                'begin building up string
                Try
                    ' Bytes 2 to 11 are the ten-character home name; the guest name below uses
                    ' bytes 16 to 25 the same way.
                    strData(0) = Trim(Chr(b(2)) & Chr(b(3)) & Chr(b(4)) & Chr(b(5)) & Chr(b(6)) & Chr(b(7)) & Chr(b(8)) & Chr(b(9)) & Chr(b(10)) & Chr(b(11)))
                    strData(1) = Trim(Chr(b(12)) & Chr(b(13))) 'home team score
                    strData(2) = Trim(Chr(b(14)) & Chr(b(15))) 'home match score
                    strData(3) = Trim(Chr(b(16)) & Chr(b(17)) & Chr(b(18)) & Chr(b(19)) & Chr(b(20)) & Chr(b(21)) & Chr(b(22)) & Chr(b(23)) & Chr(b(24)) & Chr(b(25)))
                    strData(4) = Trim(Chr(b(26)) & Chr(b(27))) 'Guest team score
                    strData(5) = Trim(Chr(b(28)) & Chr(b(29))) 'Guest match score
                    strData(6) = Trim(Chr(b(30)) & Chr(b(31)) & Chr(b(32))) 'weight
                    strData(7) = Trim(Chr(b(33))) 'advantage
                    ' H and V are mapped to Home and Guest; any other character is kept as
                    ' received.
                    If strData(7).Trim <> "" Then
                        If strData(7).Trim.ToUpper = "H" Then
                            strData(7) = "Home"
                        ElseIf strData(7).Trim.ToUpper = "V" Then
                            strData(7) = "Guest"
                        End If
                    End If
                Catch e As Exception
                End Try
                Dim bDataChanged As Boolean = False
                Dim ij As Integer = 0
                Do
                    ' Stops at the first differing field among slots 0 to 7; the clock slots are
                    ' left to 'G' packets.
                    If strData(ij) <> Data_Fields(ij) Then
                        bDataChanged = True
                        Exit Do
                    End If
                    ij += 1
                Loop While ij <= 7
                If bDataChanged Then
                    For ij = 0 To 7
                        Data_Fields(ij) = strData(ij)
                    Next
                    ' The event hands out Data_Fields itself, so handlers see the same array that
                    ' later packets overwrite.
                    RaiseEvent DataReady(Data_Fields)
                End If
            Case Asc("G"), Asc("g")
                ' Length 11 means ETX at index 10 or later; byte 6 is skipped and byte 7 holds the
                ' period.
                If b.Length < 11 Then Exit Sub 'not enough data to have made it here (excluding STX and ETX)
                Try    'Game Clock, Period
                    ' A space followed by '0' in the minutes is blanked, so bytes " 0" and "45"
                    ' become ":45" after Trim rather than "0:45".
                    If b(2) = 32 And b(3) = 48 Then
                        b(3) = 32
                    End If
                    strData(8) = Trim(Chr(b(2)) & Chr(b(3)) & ":" & Chr(b(4)) & Chr(b(5)))
                    ' Stored untrimmed; a space here gives no period text, and the trimmed checks
                    ' below raise no event for it.
                    strData(9) = Chr(b(7))
                    Select Case strData(9)
                        Case "1"
                            strData(10) = "1st"
                        Case "2"
                            strData(10) = "2nd"
                        Case "3"
                            strData(10) = "3rd"
                        Case "4"
                            strData(10) = "4th"
                        Case "5"
                            strData(10) = "5th"
                        Case "6"
                            strData(10) = "6th"
                        Case "7"
                            strData(10) = "7th"
                        Case "8"
                            strData(10) = "8th"
                        Case "9"
                            strData(10) = "9th"
                        Case Else
                            strData(10) = ""
                    End Select
                Catch e As Exception
                End Try
                Dim bDataChanged As Boolean = False
                Dim ij As Integer = 8
                Do
                    If strData(ij) <> Data_Fields(ij) Then
                        bDataChanged = True
                        Exit Do
                    End If
                    ij += 1
                Loop While ij <= 10
                If bDataChanged Then 'send if changed
                    ' A period event fires only when the period changes from a real value to a
                    ' non-empty one, e.g. "1" to "2" raises 2ndPeriodStarted; the first clock
                    ' packet (old value "#") raises none.
                    If Data_Fields(9).Trim.ToUpper <> strData(9).Trim.ToUpper Then    'if period changed
                        If Not Data_Fields(9).Trim.ToUpper.Contains("#") Then                '    and not initializing
                            If strData(9).Trim.ToUpper = "" Then

                            Else
                                Select Case strData(9).Trim
                                    Case "1"
                                        RaiseEvent DataEvent("1stPeriodStarted_FPwrestling")
                                    Case "2"
                                        RaiseEvent DataEvent("2ndPeriodStarted_FPwrestling")
                                    Case "3"
                                        RaiseEvent DataEvent("3rdPeriodStarted_FPwrestling")
                                    Case "4"
                                        RaiseEvent DataEvent("4thPeriodStarted_FPwrestling")
                                    Case "5"
                                        RaiseEvent DataEvent("5thPeriodStarted_FPwrestling")
                                    Case "6"
                                        RaiseEvent DataEvent("6thPeriodStarted_FPwrestling")
                                    Case "7"
                                        RaiseEvent DataEvent("7thPeriodStarted_FPwrestling")
                                    Case "8"
                                        RaiseEvent DataEvent("8thPeriodStarted_FPwrestling")
                                    Case "9"
                                        RaiseEvent DataEvent("9thPeriodStarted_FPwrestling")
                                End Select
                            End If
                        End If
                    End If
                    ' Slots 8 to 10 are copied only after the event check, because that check
                    ' compares against the old period.
                    For ij = 8 To 10
                        Data_Fields(ij) = strData(ij)
                    Next
                    RaiseEvent DataReady(Data_Fields)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Builds clock text from four character bytes whose values above 128 have 128 removed; the
    ''' high bit of b2 picks ":" instead of "." as the separator.
    ''' </summary>
    Private Function FigureOutClock(ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte) As String
        Dim strReturn As String
        Dim strM1 As String = ""
        Dim strM2 As String = ""
        Dim strSec1 As String = ""
        Dim strSec2 As String = ""
        If b1 > 128 Then    'b1 is 2 minutes digit
            b1 = b1 - 128
        End If
        ' &H3A is ':' and yields no tens-of-minutes digit; for example &H3A, &H35, &H33, &H34
        ' gives "5.34", while &H31, &HB2, &H33, &H34 gives "12:34".
        If b1 = &H3A Then
            strM1 = ""
        Else
            strM1 = Chr(b1)
        End If

        If b2 > 128 Then    'b2 is 1 minutes digit
            b2 -= 128
            strM2 = Chr(b2) & ":"
        Else
            strM2 = Chr(b2) & "."
        End If
        If b3 > 128 Then    'b3 is 2 seconds digit
            b3 -= 128
            strSec1 = Chr(b3)
        Else
            strSec1 = Chr(b3)
        End If
        If b4 > 128 Then    'b4 is 1 seconds digit
            b4 -= 128
            strSec2 = Chr(b4)
        Else
            strSec2 = Chr(b4)
        End If
        strReturn = strM1 & strM2 & strSec1 & strSec2
        Return strReturn
    End Function

End Class
