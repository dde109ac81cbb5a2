''' <summary>
''' The jobs of DigiPS.exe, run as the README starts it, with the serial and receiver stand-ins.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' Statut comes first, then PositionX as longitude and PositionY as latitude: 01131.000 E gives
    ''' 11 + 31/60 = 11.51667, and 4807.038 N gives 48.11730.
    ''' </summary>
    Private Const Munich As String = "RUN 11.51667 48.11730"
    ''' <summary>
    ''' From 00221.000 E and 4851.000 N: 2 + 21/60 = 2.35 and 48 + 51/60 = 48.85.
    ''' </summary>
    Private Const Paris As String = "RUN 2.35000 48.85000"

    Private Shared Sub StopAndWait(ByVal bench As Bench, ByVal digips As Process)
        ' A stop command must leave EXIT with zeroed coordinates in the file, and the process must
        ' then end within 10 s.
        bench.Command("digips.stop.cmd")
        Assert.Equal("EXIT 0.00000 0.00000", bench.WaitFor("EXIT 0.00000 0.00000", 10))
        Assert.True(digips.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub SecondStartExitsWhileOneRuns()
        Using bench As New Bench
            bench.StartReceiver(2, "4807.038 N", "01131.000 E", "A")
            Dim first As Process = bench.StartDigiPS()
            Assert.Equal(Munich, bench.WaitFor(Munich, 15))
            Dim written As String = File.ReadAllText(Bench.PositionFile)

            ' A second instance must quit while the first runs, leaving the position file as it
            ' was.
            Assert.True(bench.StartDigiPS().WaitForExit(10000))
            Assert.Equal(written, File.ReadAllText(Bench.PositionFile))

            StopAndWait(bench, first)
            ' Once the first instance has stopped, a new start must run again.
            Dim after As Process = bench.StartDigiPS()
            Assert.Equal(Munich, bench.WaitFor(Munich, 15))
            StopAndWait(bench, after)
        End Using
    End Sub

    <Fact>
    Public Sub RememberedPortIsProbedFirst()
        Using bench As New Bench
            bench.StartReceiver(2, "4807.038 N", "01131.000 E", "A")
            bench.StartReceiver(9, "4851.000 N", "00221.000 E", "A")

            ' With port 0 remembered, DigiPS must find the receiver on port 2 and remember that
            ' port when it stops.
            CodePPC.General.Tools.SaveSetting("DigiPS", "Params", "PortGPS", "0")
            Dim digips As Process = bench.StartDigiPS()
            Assert.Equal(Munich, bench.WaitFor(Munich, 15))
            StopAndWait(bench, digips)
            Assert.Equal("2", CodePPC.General.Tools.GetSetting("DigiPS", "Params", "PortGPS", "0"))

            ' With port 9 remembered, that port is tried before port 2, though both answer, so the
            ' position is Paris.
            CodePPC.General.Tools.SaveSetting("DigiPS", "Params", "PortGPS", "9")
            digips = bench.StartDigiPS()
            Assert.Equal(Paris, bench.WaitFor(Paris, 15))
            StopAndWait(bench, digips)
        End Using
    End Sub

    <Fact>
    Public Sub PortWithBadChecksumsIsNotTaken()
        Using bench As New Bench
            ' The checksum is 6A: a wrong one and a lower-case one.
            File.WriteAllText(bench.PortPath(2),
                "$GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,230394,003.1,W*6B" & vbCrLf &
                "$GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,230394,003.1,W*6a" & vbCrLf)
            Dim digips As Process = bench.StartDigiPS()
            ' INIT holds while ports are probed, and with only bad checksums on port 2 the run
            ' ends with NOGPS!.
            Assert.Equal("INIT 0.00000 0.00000", bench.WaitFor("INIT 0.00000 0.00000", 8))
            Assert.True(digips.WaitForExit(25000))
            Assert.Equal("NOGPS! 0.00000 0.00000", bench.Position())
        End Using
    End Sub

    <Fact>
    Public Sub PositionFollowsTheReceiver()
        Using bench As New Bench
            ' South and west turn both coordinates negative.
            Dim receiver As Process = bench.StartReceiver(4, "4807.038 S", "01131.000 W", "A")
            Dim digips As Process = bench.StartDigiPS()
            Assert.Equal("RUN -11.51667 -48.11730", bench.WaitFor("RUN -11.51667 -48.11730", 15))

            ' The first receiver is killed so that only the V-status one writes to port 4, and no
            ' fix gives NOFIX! with zeros.
            receiver.Kill()
            bench.StartReceiver(4, "4807.038 S", "01131.000 W", "V")
            Assert.Equal("NOFIX! 0.00000 0.00000", bench.WaitFor("NOFIX! 0.00000 0.00000", 10))
            StopAndWait(bench, digips)
        End Using
    End Sub

    <Fact>
    Public Sub CommandFilesAreDeletedAndStopEndsTheRun()
        Using bench As New Bench
            ' A stop command left before the start must not end the run, since DigiPS still
            ' reaches RUN, and it is expected to be removed.
            bench.Command("digips.stop.cmd")
            bench.StartReceiver(2, "4807.038 N", "01131.000 E", "A")
            Dim digips As Process = bench.StartDigiPS()
            Assert.Equal(Munich, bench.WaitFor(Munich, 15))

            ' Any other command file is deleted without ending the run, and the 3 s give DigiPS
            ' time to find it.
            bench.Command("digips.other.cmd")
            Thread.Sleep(3000)
            Assert.Empty(Directory.GetFiles(Bench.CommandFolder, "digips.*.cmd"))
            Assert.False(digips.HasExited)

            StopAndWait(bench, digips)
            Assert.Empty(Directory.GetFiles(Bench.CommandFolder, "digips.*.cmd"))
        End Using
    End Sub

    <Fact>
    Public Sub SilentReceiverEndsTheRun()
        Using bench As New Bench
            Dim receiver As Process = bench.StartReceiver(2, "4807.038 N", "01131.000 E", "A")
            Dim digips As Process = bench.StartDigiPS()
            Assert.Equal(Munich, bench.WaitFor(Munich, 15))

            ' Once the port falls silent, DigiPS is expected to end by itself within 30 s, leaving
            ' NODATA!.
            receiver.Kill()
            Assert.True(digips.WaitForExit(30000))
            Assert.Equal("NODATA! 0.00000 0.00000", bench.Position())
        End Using
    End Sub
End Class
