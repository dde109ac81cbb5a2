''' <summary>
''' CGPS as a caller uses it, reading a port through the Serial.dll stand-in, and the rules of
''' CGPS.InfoRMC.
''' </summary>
Public Class CGPSTests
    ''' <summary>
    ''' Full sentence with its $ lead and *6A checksum; CGPS is expected to pass it on with both
    ''' stripped.
    ''' </summary>
    Private Const Rmc As String = "$GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,230394,003.1,W*6A"
    ''' <summary>
    ''' Passed to InfoRMC so the number fields parse under whatever culture runs the tests.
    ''' </summary>
    Private ReadOnly Separator As Char = CChar(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)

    ''' <summary>Lets the Forms timer of CGPS tick until the condition holds or the time is out.</summary>
    Private Shared Sub Pump(ByVal done As Func(Of Boolean), ByVal milliseconds As Integer)
        Dim deadline As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        Do Until done() OrElse DateTime.Now > deadline
            ' The Forms timer of CGPS ticks only while this thread pumps messages, and the sleep
            ' keeps the loop from spinning.
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub CallerGetsSentencesAndTimeouts()
        Using bench As New Bench
            ' CGPS runs inside the test process, so the port folder goes into this process's own
            ' environment.
            Environment.SetEnvironmentVariable("DIGIPS_SERIAL_DIR", bench.PortFolder)
            File.WriteAllText(bench.PortPath(5), Rmc & vbCrLf)
            Dim trames As New List(Of String), infos As New List(Of CGPS.InfoRMC), timeouts As Integer
            Dim gps As New CGPS With {.Port = 6, .BaudRate = 4800, .Interval = 50, .Timeout = 1000}
            AddHandler gps.NewTrame, Sub(t) trames.Add(t)
            AddHandler gps.NewInfoRMC, Sub(i) infos.Add(i)
            AddHandler gps.TimeoutOccurs, Sub() timeouts += 1

            ' No file stands for port 6, so Start must fail.
            Assert.False(gps.Start())
            gps.Port = 5
            Assert.True(gps.Start())
            Assert.True(gps.IsRunning)
            ' Timeouts repeat once a second while the port is silent: two by 2.6 s.
            Pump(Function() False, 2600)
            gps.Stop()

            Assert.False(gps.IsRunning)
            ' Length - 4 drops the $ and the three characters *6A.
            Assert.Equal({Rmc.Substring(1, Rmc.Length - 4)}, trames)
            ' 4807.038 N is 48 + 7.038/60 = 48.1173, and 01131.000 E is 11 + 31/60 = 11.51667.
            Assert.Equal(48.1173F, infos.Single().Latitude, 4)
            Assert.Equal(11.51667F, infos.Single().Longitude, 4)
            ' The port gives one sentence and then silence, so timeouts come at about 1 s and 2 s,
            ' and the stop at 2.6 s comes before a third.
            Assert.Equal(2, timeouts)
        End Using
    End Sub

    <Fact>
    Public Sub OnlyWholeSentencesWithTheirChecksumCount()
        Using bench As New Bench
            Environment.SetEnvironmentVariable("DIGIPS_SERIAL_DIR", bench.PortFolder)
            ' A wrong and a lower-case checksum, a malformed RMC with a valid one, then a
            ' sentence cut in two reads.
            File.WriteAllText(bench.PortPath(5), Rmc.Replace("*6A", "*6B") & vbCrLf & Rmc.Replace("*6A", "*6a") & vbCrLf &
                              Rmc & vbCrLf & "$GPRMC,123519,V*10" & vbCrLf & "$GPGGA,12")
            Dim trames As New List(Of String), infos As Integer
            Dim gps As New CGPS With {.Port = 5, .Interval = 50}
            AddHandler gps.NewTrame, Sub(t) trames.Add(t)
            AddHandler gps.NewInfoRMC, Sub(i) infos += 1
            Assert.True(gps.Start())
            ' Only the valid RMC and the short V sentence pass, the *6B and *6a lines are dropped,
            ' and the GGA sentence waits for its end.
            Pump(Function() trames.Count >= 2, 2000)
            ' Completes the cut sentence, so the two reads join into one.
            File.AppendAllText(bench.PortPath(5), "3519*77" & vbCrLf)
            Pump(Function() trames.Count >= 3, 2000)
            gps.Stop()

            Assert.Equal({Rmc.Substring(1, Rmc.Length - 4), "GPRMC,123519,V", "GPGGA,123519"}, trames)
            ' The short RMC comes as a sentence but yields no InfoRMC.
            Assert.Equal(1, infos)
        End Using
    End Sub

    <Fact>
    Public Sub InfoRMCReadsItsFields()
        Dim info As New CGPS.InfoRMC("GPRMC,123519,V,4807.038,N,01131.000,E,010.0,084.4,230394,003.1,W", Separator)
        Assert.Equal("230394", info.DateFix)
        Assert.Equal("123519", info.HeureFix)
        Assert.Equal("V", info.Alerte)
        Assert.Equal(18.53F, info.Vitesse, 2)

        ' Position fields not in degree-minute shape and an empty speed field are expected to read
        ' as 0 rather than throw.
        info = New CGPS.InfoRMC("GPRMC,123519,A,48.07038,N,1131.000,E,,084.4,230394,003.1,W", Separator)
        Assert.Equal(0, info.Latitude)
        Assert.Equal(0, info.Longitude)
        Assert.Equal(0, info.Vitesse)

        ' Eleven fields instead of twelve, and then a sentence other than GPRMC, must both be
        ' refused.
        Assert.Throws(Of ArgumentException)(Function() New CGPS.InfoRMC("GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,230394,003.1", Separator))
        Assert.Throws(Of ArgumentException)(Function() New CGPS.InfoRMC("GPGGA,123519,A,4807.038,N,01131.000,E,022.4,084.4,230394,003.1,W", Separator))
    End Sub
End Class
