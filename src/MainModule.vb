' Runs a background program that finds a GPS on a serial port and keeps an XML file updated with
' its last position and a status code. Main allows a single instance, restores the last working
' port and probes ports until one yields a valid sentence. It then loops, polling a folder for
' command files, until a stop command or a reception timeout sets TerminerProgramme. Position and
' status reach the file through EcrirePosition, which is called from RMC events and at each stage
' of startup and shutdown.
Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports CodePPC.General
Module MainModule
    ''' <summary>
    ''' Output XML file; PositionX holds longitude and PositionY latitude.
    ''' </summary>
    Public FichierPositions As String
    Public DossierCommandes As String
    ''' <summary>
    ''' Set by the search handler when any valid sentence arrives on the port under test.
    ''' </summary>
    Public NewTrameGPS As Boolean
    Public PortGPS As Integer
    Public TerminerProgramme As Boolean
    Public LeGPS As CGPS
    ''' <summary>
    ''' Status written on exit, set together with TerminerProgramme by the stop command or the
    ''' timeout handler.
    ''' </summary>
    Public StatutDeFin As String
    Public Const STATUT_INITIALISATION As String = "INIT"
    Public Const STATUT_ERREUR_PAS_DE_GPS As String = "NOGPS!"
    Public Const STATUT_ERREUR_PAS_DE_TRAME As String = "NODATA!"
    Public Const STATUT_ERREUR_NOFIX As String = "NOFIX!"
    Public Const STATUT_EXIT As String = "EXIT"
    Public Const STATUT_RUN As String = "RUN"

    Private Const ERROR_ALREADY_EXISTS As Integer = 183

    Declare Function CreateMutex Lib "Coredll" (ByVal lpMutexAttributes As IntPtr, ByVal bInitiaOwner As Boolean, ByVal lpName As String) As IntPtr
    Declare Function GetLastError Lib "Coredll" () As Integer
    Declare Sub SetLastError Lib "Coredll" (ByVal wError As Integer)

    Public Sub Main()
        Dim hMutex As IntPtr
        Dim err As Integer

        err = GetLastError() 'Init Last Error
        hMutex = CreateMutex(IntPtr.Zero, True, "MUTEXDIGIPS")
        err = GetLastError()
        ' A named mutex that already exists means another instance is running, so this one quits.
        If err = ERROR_ALREADY_EXISTS Then
            Exit Sub
        End If

        FichierPositions = "\my documents\digips.xml"
        DossierCommandes = "\my documents"

        ' A saved value of 0 means no known port, so the search keeps its default order.
        PortGPS = Integer.Parse(Tools.GetSetting("DigiPS", "Params", "PortGPS", "0"))
        ' Removes leftover command files so a stop request from an earlier run cannot end this one
        ' at once.
        DetruireCommandes()
        EcrirePosition(0, 0, STATUT_INITIALISATION)

        LeGPS = New CGPS
        LeGPS.BaudRate = 4800
        If (Not RechercherGPS()) Then
            LeGPS.Stop()
            EcrirePosition(0, 0, STATUT_ERREUR_PAS_DE_GPS)
            Exit Sub
        End If

        ' The port that answered is stored so the next run tries it first.
        Tools.SaveSetting("DigiPS", "Params", "PortGPS", PortGPS.ToString())

        AddHandler LeGPS.NewTrame, AddressOf GPS_NewTrame
        AddHandler LeGPS.NewInfoRMC, AddressOf GPS_NewInfoRMC

        EcrirePosition(0, 0, STATUT_RUN)

        ' Set after the search, which ran with the default 5000 ms and no timeout handler; the
        ' setter restarts the clock for the 20 s window.
        LeGPS.Timeout = 20000
        AddHandler LeGPS.TimeoutOccurs, AddressOf GPS_TimeoutOccurs

        Do While (Not TerminerProgramme)
            ExecuterCommandes()
            ' DoEvents lets the GPS timer tick, so reading, parsing and the event handlers run on
            ' this thread between sleeps.
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(250)
        Loop
        LeGPS.Stop()
        RemoveHandler LeGPS.NewTrame, AddressOf GPS_NewTrame
        RemoveHandler LeGPS.NewInfoRMC, AddressOf GPS_NewInfoRMC
        RemoveHandler LeGPS.TimeoutOccurs, AddressOf GPS_TimeoutOccurs
        EcrirePosition(0, 0, StatutDeFin)
        DetruireCommandes()

    End Sub

    Private Sub ExecuterCommandes()
        Static lastCheck As Integer
        ' Checks at most once a second and handles only the first matching file per check; unknown
        ' commands are deleted without effect.
        If (Environment.TickCount - lastCheck) < 1000 Then Exit Sub
        Dim Commandes As String() = Directory.GetFiles(DossierCommandes, "digips.*.cmd")
        If (Commandes.Length > 0) Then
            Dim cmd As String = System.IO.Path.GetFileName(Commandes(0)).ToUpper()
            Select Case cmd
                Case "DIGIPS.STOP.CMD"
                    StatutDeFin = STATUT_EXIT
                    TerminerProgramme = True
                Case Else
            End Select
            Try
                File.Delete(Commandes(0))
            Catch ex As Exception
            End Try
        End If
        lastCheck = Environment.TickCount
    End Sub

    Public Sub DetruireCommandes()
        Dim Commandes As String() = Directory.GetFiles(DossierCommandes, "digips.*.cmd")
        For Each cmd As String In Commandes
            Try
                File.Delete(cmd)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Sub EcrirePosition(ByVal wPX As Single, ByVal wPY As Single, ByVal wStatut As String)
        Static lastPX As Single = Single.NaN
        Static lastPY As Single = Single.NaN
        Static lastStatut As String = ""
        ' Identical output is not rewritten. The NaN initial values compare unequal to everything,
        ' so the first call always writes.
        If (wPX = lastPX) AndAlso (wPY = lastPY) AndAlso (lastStatut = wStatut) Then Exit Sub

        Dim xmltw As XmlTextWriter = Nothing
        Try
            xmltw = New XmlTextWriter(FichierPositions, System.Text.Encoding.Default)
        Catch ex As Exception 'Connexion Active Sync
            ' The last values are left untouched, so the same data is attempted again on the next
            ' call.
            Exit Sub
        End Try
        With xmltw
            .WriteStartElement("GPSdata")
            ' Five decimals with the comma replaced by a dot, so 2.35 becomes 2.35000 whatever the
            ' culture.
            .WriteElementString("PositionX", String.Format("{0:0.00000}", wPX).Replace(",", "."))
            .WriteElementString("PositionY", String.Format("{0:0.00000}", wPY).Replace(",", "."))
            .WriteElementString("Statut", wStatut)
            .WriteEndElement()
        End With
        xmltw.Close()
        lastPX = wPX
        lastPY = wPY
        lastStatut = wStatut
    End Sub

    Private Function RechercherGPS() As Boolean
        Dim lstPortsPossibles As New ArrayList
        With lstPortsPossibles
            .Add(2)
            .Add(4)
            .Add(7)
            .Add(8)
            .Add(1)
            .Add(3)
            .Add(5)
            .Add(6)
            .Add(9)
            .Add(10)
            .Add(11)
            .Add(12)
            .Add(13)
            .Add(14)
            .Add(15)
            .Add(16)
        End With

        ' A saved port is moved to the front of the list; a saved 5 gives the order 5, 2, 4, 7, 8,
        ' 1, 3, 6, 9 and so on.
        If (PortGPS > 0) Then
            For Each p As Integer In lstPortsPossibles
                If p = PortGPS Then
                    lstPortsPossibles.Remove(p)
                    Exit For
                End If
            Next
            lstPortsPossibles.Insert(0, PortGPS)
        End If

        AddHandler LeGPS.NewTrame, AddressOf RechercheGPS_NewTrame
        Dim Found As Boolean
        ' Each port gets up to 10 s. The first to deliver a valid sentence wins and stays open,
        ' since Start on the next port closes the previous one first.
        For Each port As Integer In lstPortsPossibles
            If WaitForNewGpsTrame(port, 10) Then
                PortGPS = port
                Found = True
                Exit For
            End If
        Next
        RemoveHandler LeGPS.NewTrame, AddressOf RechercheGPS_NewTrame

        Return Found
    End Function

    ''' <summary>
    ''' Starts the GPS on wPort and pumps messages every 100 ms until the search handler fires or
    ''' wTimeout seconds pass. A port that cannot be opened fails at once.
    ''' </summary>
    Private Function WaitForNewGpsTrame(ByVal wPort As Integer, ByVal wTimeout As Integer) As Boolean
        Dim debut As Long
        LeGPS.Port = wPort
        If Not LeGPS.Start() Then Return False

        debut = Now.Ticks
        NewTrameGPS = False
        Do While (Not NewTrameGPS)
            If TimeSpan.FromTicks(Now.Ticks - debut).TotalSeconds >= wTimeout Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        Loop
        Return NewTrameGPS
    End Function

    Private Sub RechercheGPS_NewTrame(ByVal wTrame As String)
        NewTrameGPS = True
    End Sub

    Private Sub GPS_NewInfoRMC(ByVal wInfo As CGPS.InfoRMC)
        ' Status A is a valid fix; any other status writes zero coordinates with the no-fix
        ' status.
        If (wInfo.Alerte = "A") Then
            EcrirePosition(wInfo.Longitude, wInfo.Latitude, STATUT_RUN)
        Else
            EcrirePosition(0, 0, STATUT_ERREUR_NOFIX)
        End If
    End Sub

    Private Sub GPS_TimeoutOccurs()
        ' Records the no-data status and ends the main loop.
        StatutDeFin = STATUT_ERREUR_PAS_DE_TRAME
        TerminerProgramme = True
    End Sub

    Private Sub GPS_NewTrame(ByVal wTrame As String)
        'Rien
    End Sub
End Module
