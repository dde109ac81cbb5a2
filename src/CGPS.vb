' Reads NMEA sentences from a serial port through native Serial.dll calls and raises events for
' them. Start opens the port and enables a Forms timer. Each tick reads the bytes waiting, appends
' them to a text buffer and cuts out every complete CRLF-terminated line. It verifies each line's
' checksum and raises NewTrame with the body between the dollar sign and the asterisk. Bodies
' starting with GPRMC are also parsed into an InfoRMC and raised through NewInfoRMC. The handle in
' pSerial is the running state shared by Start, Stop and the tick, and pLastReception drives
' TimeoutOccurs when no valid sentence arrives in time.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Public Class CGPS

    ''' <summary>
    ''' Holds the fields of one RMC sentence. The parsing constructor throws ArgumentException when
    ''' the body has fewer than 12 comma fields or a first field other than GPRMC, so callers must
    ''' catch it.
    ''' </summary>
    Public Class InfoRMC
        Public DateFix As String
        Public HeureFix As String
        Public Alerte As String
        Public Latitude As Single
        Public Longitude As Single
        Public Vitesse As Single
        ''' <summary>
        ''' Checksum-verified body given to the constructor, without the leading dollar sign or the
        ''' trailing asterisk and checksum.
        ''' </summary>
        Public GpsTrame As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal wTrame As String, ByVal wSeparateurDecimal As Char)
            GpsTrame = wTrame

            Dim lParts As String() = wTrame.Split(New Char() {","c})

            If lParts.Length < 12 Then Throw New ArgumentException
            If lParts(0) <> "GPRMC" Then Throw New ArgumentException

            DateFix = lParts(9)
            HeureFix = lParts(1)

            ' Status field as received; the caller treats A as a valid fix and any other value as
            ' no fix.
            Alerte = lParts(2)
            ' Speed is field 7 scaled by 1.853184. An empty or malformed field leaves Vitesse at 0
            ' instead of rejecting the whole sentence. The dot is swapped for the local decimal
            ' separator because Single.Parse follows the current culture.
            Try
                Vitesse = Single.Parse(lParts(7).Replace("."c, wSeparateurDecimal)) * 1.853184F
            Catch
            End Try

            ' Latitude is two degree digits followed by minutes. For 4807.038,N: Deg 48, Min
            ' 7.038, so 48 + 7.038/60 = 48.1173, and S negates it. A field of any other shape
            ' leaves Latitude at 0.
            If lParts(3) Like "####.####" OrElse lParts(3) Like "####.###" Then
                If lParts(4) = "N" Or lParts(4) = "S" Then
                    Dim Deg As Single = Single.Parse(lParts(3).Substring(0, 2))
                    Dim Min As Single = Single.Parse(lParts(3).Substring(2).Replace("."c, wSeparateurDecimal))
                    Latitude = ToUnit(Deg, Min)
                    If lParts(4) = "S" Then
                        Latitude = -Latitude
                    End If
                End If
            End If
            ' Longitude uses three degree digits before the minutes; W negates the result.
            If lParts(5) Like "#####.####" OrElse lParts(5) Like "#####.###" Then
                If lParts(6) = "E" Or lParts(6) = "W" Then
                    Dim Deg As Single = Single.Parse(lParts(5).Substring(0, 3))
                    Dim Min As Single = Single.Parse(lParts(5).Substring(3).Replace("."c, wSeparateurDecimal))
                    Longitude = ToUnit(Deg, Min)
                    If lParts(6) = "W" Then
                        Longitude = -Longitude
                    End If
                End If
            End If
        End Sub

    End Class

    Public Event NewInfoRMC(ByVal wInfo As InfoRMC)
    Public Event ExeptionOccurs(ByVal wExeption As Exception)
    Private WithEvents pTimer As Timer
    Private pSerial As IntPtr
    ''' <summary>
    ''' Receive buffer of 1001 bytes, cleared and refilled on every tick.
    ''' </summary>
    Private pBuffer As Byte() = New Byte(1000) {}
    ''' <summary>
    ''' Text not yet ended by CRLF, kept across ticks so a sentence split between two reads is
    ''' reassembled.
    ''' </summary>
    Private pBufferTrames As String
    ''' <summary>
    ''' Tick count of the last valid sentence; 0 means the timeout clock restarts on the next tick.
    ''' </summary>
    Private pLastReception As Long
    Private pSeparateurDecimal As Char
    Private pTimeout As Integer = 5000
    Private pInterval As Integer = 500
    Private pPort As Integer = 1
    Private pBaudRate As Integer = 9600

#Region " API Serial.dll "
    Private Declare Function Serial_Open Lib "Serial.dll" Alias "SerialOpen" (ByVal wPort As String, _
            ByVal wBaudRate As Integer, _
            ByVal wParity As String, _
            ByVal wByteSize As Byte, _
            ByVal wStopBits As String) As IntPtr
    Private Declare Sub Serial_Close Lib "Serial.dll" Alias "SerialClose" (ByVal wHandle As IntPtr)
    Private Declare Function Serial_Write Lib "Serial.dll" Alias "SerialWrite" (ByVal wHandle As IntPtr, ByVal wBuffer As String) As Boolean
    Private Declare Function Serial_Read Lib "Serial.dll" Alias "SerialRead" (ByVal wHandle As IntPtr, ByVal wInBuffer As String, ByVal wInBufferSize As Integer) As Integer
    Private Declare Function Serial_ReadBytes Lib "Serial.dll" Alias "SerialRead2" (ByVal wHandle As IntPtr, ByVal wBuffer As Byte(), ByVal wInbufferSize As Integer) As Integer
    Private Declare Sub Serial_ClearInBuffer Lib "Serial.dll" Alias "SerialClearInBuffer" (ByVal wHandle As IntPtr)
    Private Declare Sub Serial_ClearOutBuffer Lib "Serial.dll" Alias "SerialClearOutBuffer" (ByVal wHandle As IntPtr)
#End Region

    ''' <summary>
    ''' Converts whole degrees plus minutes into decimal degrees.
    ''' </summary>
    Private Shared Function ToUnit(ByVal wDeg As Single, ByVal wMin As Single) As Single
        Return wDeg + wMin / 60
    End Function

#Region " Serial.dll "
    Private Function OpenSerial() As Boolean
        ' Any handle still open is closed first, so Start can be called again for another port
        ' without leaving the previous one open.
        CloseSerial()
        ' Port 3 gives COM3:, with no parity, 8 data bits and 1 stop bit; a zero handle means the
        ' open failed.
        pSerial = Serial_Open(String.Format("COM{0}:", pPort), pBaudRate, "N", 8, 1)
        Return Not pSerial.Equals(IntPtr.Zero)
    End Function

    Private Sub CloseSerial()
        If Not pSerial.Equals(IntPtr.Zero) Then
            Serial_Close(pSerial)
            pSerial = IntPtr.Zero
        End If
    End Sub

#End Region

    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return Not pSerial.Equals(IntPtr.Zero)
        End Get
    End Property

    Public Property Timeout() As Integer
        Get
            Return pTimeout
        End Get
        Set(ByVal Value As Integer)
            ' Resetting the reference makes the new timeout count from the next tick rather than
            ' from an older reception.
            pLastReception = 0
            pTimeout = Value
        End Set
    End Property

    Public Property Interval() As Integer
        Get
            Return pInterval
        End Get
        Set(ByVal Value As Integer)
            pInterval = Value
            ' The timer is paused while its interval changes, then put back in whatever enabled
            ' state it had.
            Dim lActif As Boolean = pTimer.Enabled
            pTimer.Enabled = False
            pTimer.Interval = Value
            pTimer.Enabled = lActif
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return pPort
        End Get
        Set(ByVal Value As Integer)
            pPort = Value
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            Return pBaudRate
        End Get
        Set(ByVal Value As Integer)
            pBaudRate = Value
        End Set
    End Property


    Public Sub New()
        pSeparateurDecimal = DeterminerSeparateurDecimal()
        pTimer = New Timer
    End Sub

    Public Function Start() As Boolean
        If (Not OpenSerial()) Then Return False
        ' Clears the timeout reference so a time left from an earlier run cannot trigger an
        ' immediate timeout.
        pLastReception = 0
        pTimer.Interval = pInterval
        pTimer.Enabled = True
        Return True
    End Function

    Public Sub [Stop]()
        pTimer.Enabled = False
        CloseSerial()
    End Sub

    ''' <summary>
    ''' Validates a line of the form $body*hh and, on success, replaces the ByRef argument with the
    ''' body alone.
    ''' </summary>
    Private Function CheckTrame(ByRef wTrameReference As String) As Boolean
        If wTrameReference = "" Then
            Return False
        End If
        Dim lTrame As String = wTrameReference
        If lTrame(0) <> "$"c Then
            Return False
        End If
        If (lTrame.Substring((lTrame.Length - 3), 1) <> "*") Then
            Return False
        End If
        Dim lCheckSum As Integer
        Dim i As Integer
        ' XORs every character between the dollar sign and the asterisk. For $A*41 the only
        ' character is A (0x41), which gives 41 and matches.
        For i = 1 To lTrame.Length - 4
            lCheckSum = lCheckSum Xor Asc(lTrame.Chars(i))
        Next
        Dim lChkSum As String = Hex(lCheckSum)
        ' Hex drops a leading zero, so a checksum of 0x0A is padded to 0A before it is compared
        ' with the two characters after the asterisk.
        If lChkSum.Length < 2 Then lChkSum = "0" & lChkSum
        If lChkSum <> lTrame.Substring(lTrame.Length - 2, 2) Then
            Return False
        End If
        wTrameReference = lTrame.Substring(1, lTrame.Length - 4)
        Return True
    End Function

    ''' <summary>
    ''' A Forms timer ticks only while the message loop is pumped, which is why callers run DoEvents
    ''' while waiting.
    ''' </summary>
    Private Sub pTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles pTimer.Tick
        If (Not IsRunning) Then Exit Sub
        ' Raises TimeoutOccurs when more than pTimeout ms have passed since the last valid
        ' sentence, or since the first tick after a reset. The reference then returns to 0, so the
        ' event repeats only after another full period.
        If (pLastReception = 0) Then
            pLastReception = Environment.TickCount
        Else
            Dim Temps As Long = Environment.TickCount - pLastReception
            If (Temps > pTimeout) Then
                pLastReception = 0
                RaiseEvent TimeoutOccurs()
            End If
        End If

        Array.Clear(pBuffer, 0, pBuffer.Length)
        Dim lu As Integer = Serial_ReadBytes(pSerial, pBuffer, pBuffer.Length)
        If lu > 0 Then
            pBufferTrames &= System.Text.Encoding.Default.GetString(pBuffer, 0, lu)
            Dim FinTrame As Integer
            ' Extracts each complete line; the text after the last CRLF stays in pBufferTrames.
            Do
                FinTrame = pBufferTrames.IndexOf(vbCrLf)
                If (FinTrame = -1) Then
                    Exit Do
                End If
                Dim lTrame As String = pBufferTrames.Substring(0, FinTrame)
                pBufferTrames = pBufferTrames.Substring(FinTrame + 2)
                ' Lines that fail the checksum are dropped silently and do not reset the timeout
                ' clock.
                If CheckTrame(lTrame) Then
                    RaiseEvent NewTrame(lTrame)
                    Select Case lTrame.Substring(0, 6)
                        Case "GPRMC,"
                            Dim lInfo As InfoRMC = Nothing
                            ' A sentence that the InfoRMC constructor rejects raises no
                            ' NewInfoRMC, although NewTrame was already raised for it.
                            Try
                                lInfo = New InfoRMC(lTrame, pSeparateurDecimal)
                            Catch
                            End Try
                            If lInfo IsNot Nothing Then
                                RaiseEvent NewInfoRMC(lInfo)
                            End If
                    End Select
                    pLastReception = Environment.TickCount
                End If
            Loop
        End If
    End Sub


    ''' <summary>
    ''' Formats 1.15 with the current culture and takes the character after the 1. This gives the
    ''' dot or comma to substitute into NMEA numbers.
    ''' </summary>
    Private Function DeterminerSeparateurDecimal() As String
        Dim SeparateurDecimal As String = 1.15.ToString()
        Return SeparateurDecimal.Substring(1, 1)
    End Function

    Public Event NewTrame(ByVal wTrame As String)
    Public Event TimeoutOccurs()

End Class
