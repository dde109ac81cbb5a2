''' <summary>
''' Starts DigiPS.exe as the README does, with GPS receiver stand-ins writing to ports that are
''' files in a folder of the bench's own, and reads the position file that DigiPS keeps.
''' </summary>
Public Class Bench
    Implements IDisposable

    Public Const CommandFolder As String = "/my documents"
    Public Shared ReadOnly PositionFile As String = Path.Combine(CommandFolder, "digips.xml")
    Public ReadOnly PortFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Started As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(PortFolder)
        File.Delete(PositionFile)
    End Sub

    Public Function StartDigiPS() As Process
        Return Launch("mono", """" & Path.Combine(AppContext.BaseDirectory, "DigiPS.exe") & """")
    End Function

    ''' <summary>Latitude and longitude as NMEA writes them, e.g. "4807.038 N" and "01131.000 E".</summary>
    Public Function StartReceiver(ByVal port As Integer, ByVal latitude As String, ByVal longitude As String, ByVal status As String) As Process
        Dim script As String = Path.Combine(AppContext.BaseDirectory, "../../../../stubs/gps-receiver.sh")
        Return Launch("bash", String.Format("""{0}"" ""{1}"" {2} {3} {4}", script, PortPath(port), latitude, longitude, status))
    End Function

    Public Function PortPath(ByVal port As Integer) As String
        Return Path.Combine(PortFolder, "COM" & port)
    End Function

    Private Function Launch(ByVal program As String, ByVal arguments As String) As Process
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False}
        info.EnvironmentVariables("DIGIPS_SERIAL_DIR") = PortFolder
        Dim launched As Process = Process.Start(info)
        Started.Add(launched)
        Return launched
    End Function

    ''' <summary>"Statut PositionX PositionY" as the file holds them, Nothing while it can't be read.</summary>
    Public Function Position() As String
        Try
            Dim doc As New XmlDocument
            doc.Load(PositionFile)
            With doc.DocumentElement
                Return String.Join(" ", .Item("Statut").InnerText, .Item("PositionX").InnerText, .Item("PositionY").InnerText)
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Waits until the file holds the expected position, and returns the last one read.</summary>
    Public Function WaitFor(ByVal expected As String, ByVal seconds As Integer) As String
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        Do
            Dim read As String = Position()
            If read = expected OrElse DateTime.Now > deadline Then Return read
            Thread.Sleep(100)
        Loop
    End Function

    Public Sub Command(ByVal name As String)
        File.WriteAllText(Path.Combine(CommandFolder, name), "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In Started
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        Next
        For Each cmd As String In Directory.GetFiles(CommandFolder, "digips.*.cmd")
            File.Delete(cmd)
        Next
        Directory.Delete(PortFolder, True)
    End Sub
End Class
