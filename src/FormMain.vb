' Drives the main window that compares probe tips used by the active PC-DMIS part program with a
' second tip list, which comes either from a HexMF connection or from EbProbes.json. Reading
' PC-DMIS fills PcdProbesCollection and a list of probe file names. Reading HexMF or the JSON file
' fills EbProbesCollection. The compare button stores the difference in MissingProbes and paints
' those rows yellow; print and export use that result. PC-DMIS open and close events only set the
' bPartOpened and bPartClosed flags, and two timers poll the flags to reload or clear the display.
' FormMain_Load must create the logger and the managers first, because nearly every other method
' calls MyLogger without a null check.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports PCDLRN
Imports LORROTIX

Partial Public Class FormMain

    ''' <summary>
    ''' Created in FormMain_Load after the old log lines are trimmed. Methods that can run earlier,
    ''' such as CleanOldLogEntries and the toolbar helpers, call it through ?. and so log nothing
    ''' while it is still Nothing.
    ''' </summary>
    Private MyLogger As SimpleLogger

    ' Manager-Instanzen
    Private _probeProcessor As ProbeProcessor
    ''' <summary>
    ''' Reads and writes probe collections as JSON for the export and import buttons. It is created
    ''' in FormMain_Load with the shared logger.
    ''' </summary>
    Private _filesHandler As ProbeFilesHandler
    ''' <summary>
    ''' Shows the print selection dialog and prints whichever collection TsBtnPrint_Click passes to
    ''' it.
    ''' </summary>
    Private _printingManager As PrintingManager

    ' HexMF-Verbindung
    Private _connector As HexMFConnector

    ''' <summary>
    '''  Letzte gelesene Probe.
    '''  Wichtig, wenn pro Probe mehrere Spitzen auf der Maschine abgelegt sind.
    ''' </summary>
    Private MyLastReadProbe As String

    ' ===============================
    'Flags
    Private bPartClosed As Boolean = False

    ''' <summary>
    ''' Set by PcdAppEvents_OnOpenPartProgram for any routine that opens. TimerPartOpened_Tick
    ''' clears it before reloading, so a second open event that arrives during the reload is handled
    ''' on a later tick.
    ''' </summary>
    Private bPartOpened As Boolean = False

    ''' <summary>
    ''' Bold column header font of both tip grids, made once so each formatting reuses it.
    ''' </summary>
    Private ReadOnly _gridHeaderFont As Font


    ''' <summary>
    ''' Sammlung aller PC-DMIS Probe Objekte
    ''' </summary>
    Public PcdProbesCollection As New CollectionProbes

    ''' <summary>
    ''' Tips from HexMF or from EbProbes.json, bound to DataGvEbTips. The HexMF reader clears and
    ''' refills this same instance, while the JSON import replaces it with a newly read collection.
    ''' </summary>
    Public EbProbesCollection As New CollectionProbes

    ''' <summary>
    ''' Result of the last comparison. Every new PC-DMIS read, HexMF read and JSON import clears it,
    ''' so the highlighting, the missing-tips export and printing never use a result that belongs to
    ''' lists that are no longer shown.
    ''' </summary>
    Public MissingProbes As New CollectionProbes

    Public IppProbeLst As New List(Of String)

    ''' <summary>
    ''' Folder of the active part program, taken from PcdPart.Path. While it is Nothing, the PC-DMIS
    ''' JSON export and import connect to PC-DMIS first to get it. The missing-tips export refuses
    ''' to run while it is empty.
    ''' </summary>
    Public MyTargetFolder As String

    ' Zeitlimits für die HexMF-Verbindung
    Private Shared ReadOnly ConnectTimeout As TimeSpan = TimeSpan.FromSeconds(30)
    ''' <summary>
    ''' Each CancellationTokenSource is built from one of these spans, so its token cancels on its
    ''' own after 30 s for connecting and after 20 s for loading probes.
    ''' </summary>
    Private Shared ReadOnly LoadProbesTimeout As TimeSpan = TimeSpan.FromSeconds(20)

#Region "MyPcdEvents"

    ''' <summary>
    ''' Because the field is WithEvents, assigning it in MyPcdConnect or TsBtnPcd_Click attaches the
    ''' OnOpenPartProgram and OnClosePartProgram handlers. Until then, no open or close event can
    ''' set the timer flags.
    ''' </summary>
    Private WithEvents PcdAppEvents As ApplicationObjectEvents

#End Region

    ''' <summary>
    ''' The header font is built after InitializeComponent, so it derives from the form font set by
    ''' the designer. The closing handler is attached here, not through a Handles clause.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Created once and reused by every FormatDataGridView call, instead of building a new Font
        ' on each format.
        _gridHeaderFont = New Font(Font, FontStyle.Bold)
        AddHandler FormClosing, AddressOf FormMain_Closing
    End Sub

#Region "Connect und Disconnect zu PC-DMIS"

    '''<summary>
    ''' Initialisiert die Erkennung von Ereignissen, die von PC-DMIS ausgelöst werden.
    '''</summary>
    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Startup order matters: old log lines are trimmed, then the logger and managers are
        ' created, the window size and position are restored, the toolbar is laid out, and finally
        ' PC-DMIS is connected. Any exception shows a message box instead of ending the
        ' application.
        Try
            ' Logging initialisieren
            Dim logDir As String = Path.Combine(My.Application.Info.DirectoryPath, "Logs")

            ' Log-Datei-Maintenance: Alte Log-Einträge löschen
            Dim currentLogFile As String = Path.Combine(logDir, "log.txt")
            ' Trimming runs before the logger is created, so it works on the file before this
            ' session writes to it. CleanOldLogEntries keeps only lines dated within the last 3
            ' days, and deletes the file when no line is left.
            If File.Exists(currentLogFile) Then
                CleanOldLogEntries(currentLogFile, 3)

                If File.Exists(currentLogFile) Then
                    CleanOldLogEntries(currentLogFile, 3)
                End If
            End If


            ' The log lives in a Logs folder under the application directory, the same folder
            ' whose log.txt was trimmed above.
            MyLogger = New SimpleLogger(logDir)
            MyLogger.Info("========== Application started ==========", "FormMain_Load")

            ' Manager-Instanzen initialisieren
            _probeProcessor = New ProbeProcessor(MyLogger)
            _filesHandler = New ProbeFilesHandler(MyLogger)
            _printingManager = New PrintingManager(MyLogger)
            MyLogger.Debug("Manager initialized.", "FormMain_Load")

            ' Formtitle setzen
            Me.Text = $"{My.Application.Info.AssemblyName} Version {My.Application.Info.Version}"
            MyLogger.Info($"Form title set: {Me.Text}", "FormMain_Load")

            ' Einstellungen aus My.Settings laden oder Standardwerte verwenden
            Dim savedHeight As Integer = My.Settings.FormMainHeight
            Dim savedWidth As Integer = My.Settings.FormMainWidth

            ' Standardwerte verwenden, falls keine gespeicherten Werte vorhanden sind
            If savedHeight <= 0 Then savedHeight = 600
            If savedWidth <= 0 Then savedWidth = 800

            ' Größe des Formulars aus gespeicherten Einstellungen setzen
            Me.Size = New Size(savedWidth, savedHeight)
            MyLogger.Debug($"Window size restored: {Me.Size}", "FormMain_Load")

            ' ===== Position wiederherstellen =====
            ' Prüfe, ob gespeicherte Position noch auf Bildschirm ist
            Dim savedLocation As New Point(My.Settings.FormMainLeft, My.Settings.FormMainTop)

            ' Wenn Koordinaten außerhalb des Bildschirms liegen, Fenster zentrieren
            If IsLocationOnScreen(savedLocation) Then
                Me.Location = savedLocation
                MyLogger.Debug($"Window position restored: {savedLocation}", "FormMain_Load")
            Else
                ' Zur Sicherheit: Zentriere Fenster auf dem Bildschirm
                Me.CenterToScreen()
                MyLogger.Debug("Window centered - original position invalid", "FormMain_Load")
            End If

            AddHandler Me.Resize, AddressOf FormMain_Resize

            ' Toolbar responsive konfigurieren
            ConfigureResponsiveToolbar()
            ' Automatische Verbindung mit PC-DMIS
            MyPcdConnect()
        Catch ex As Exception
            ' The stack trace is logged here, and HandleFormLoadError shows it to the user as
            ' well.
            MyLogger.Error("Error loading form", ex.StackTrace, "FormMain_Load")
            HandleFormLoadError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hilfsmethode zum Löschen der Probenanzeige.
    ''' </summary>
    Private Sub ClearPcdProbeDisplay()
        ' Unbinds the PC-DMIS list box and grid and drops the collection itself. Later code that
        ' reads PcdProbesCollection, such as the compare, splitter and print paths, must allow for
        ' it being Nothing after a routine was closed.
        Try
            LstBoxPcdProbes.DataSource = Nothing
            DataGvPcdTips.DataSource = Nothing
            PcdProbesCollection = Nothing
            MyLogger.Debug("PC-DMIS probe display cleared", "ClearPcdProbeDisplay")
        Catch ex As Exception
            MyLogger.Error($"Error clearing probe display: {ex.Message}", ex.StackTrace, "ClearPcdProbeDisplay")
        End Try
    End Sub
    '''<summary>
    ''' Überprüft, ob ein Punkt auf mindestens einem Bildschirm sichtbar ist.
    '''</summary>

    Private Function IsLocationOnScreen(location As Point) As Boolean
        ' Checks each monitor's working area in turn and returns True on the first one that
        ' contains the point. If the screen query fails, the point counts as off screen, so
        ' FormMain_Load centers the window.
        Try
            For Each scr As Screen In Screen.AllScreens
                ' WorkingArea berücksichtigt Taskleiste, aber nicht versetzte Desktop-Erweiterungen
                If scr.WorkingArea.Contains(location) Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            MyLogger.Warning($"Error checking window position: {ex.Message}", "IsLocationOnScreen")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aktiviert die Timer zur Überwachung geöffneter und geschlossener Messroutinen.
    '''</summary>
    Private Sub EnableTimers()
        ' Each timer is checked for Nothing on its own, so one missing timer does not stop the
        ' other from being enabled.
        Try
            If TimerPartClosed IsNot Nothing Then
                TimerPartClosed.Enabled = True
                MyLogger.Debug("TimerPartClosed enabled", "EnableTimers")
            End If
            If TimerPartOpened IsNot Nothing Then
                TimerPartOpened.Enabled = True
                MyLogger.Debug("TimerPartOpened enabled", "EnableTimers")
            End If
        Catch ex As Exception
            MyLogger.Error($"Error enabling timers: {ex.Message}", ex.StackTrace, "EnableTimers")
        End Try
    End Sub

    ''' <summary>
    ''' Behandelt Fehler beim Laden des Formulars und zeigt entsprechende Meldungen an.
    '''</summary>

    Private Sub HandleFormLoadError(ex As Exception)
        ' Shows the message and the stack trace in one box. A failure while showing it is only
        ' logged, so this method never throws back into FormMain_Load.
        Try
            Dim appTitle As String = My.Application.Info.AssemblyName
            MessageBox.Show($"Error loading form: {ex.Message}{vbCrLf}{vbCrLf}Details: {ex.StackTrace}", $"{appTitle} - FormMain_Load", MessageBoxButtons.OK, MessageBoxIcon.Error)
            MyLogger.Error($"Form load error displayed: {ex.Message}", ex.StackTrace, "HandleFormLoadError")
        Catch displayEx As Exception
            MyLogger.Error($"Error in HandleFormLoadError: {displayEx.Message}", displayEx.StackTrace, "HandleFormLoadError")
        End Try
    End Sub

    ''' <summary>
    ''' Gibt beim Schließen des Formulars die PC-DMIS-Objekte frei.
    '''</summary>
    Private Sub FormMain_Closing(sender As Object, e As FormClosingEventArgs)
        ' PC-DMIS objects are released before the final log line is written. An error during
        ' release is logged and does not cancel the closing.
        Try
            ModPcdFunctions.PcdRelease()
            MyLogger.Info("========== Application closed ==========", "FormMain_Closing")
        Catch ex As Exception
            MyLogger.Error($"Error closing form: {ex.Message}", ex.StackTrace, "FormMain_Closing")
        End Try
    End Sub

    ''' <summary>
    ''' Stellt die Verbindung zu PC-DMIS her und registriert die Anwendungsereignisse.
    ''' </summary>
    Private Async Sub MyPcdConnect()
        ' Runs as Async Sub started from FormMain_Load, which does not wait for it, so the form is
        ' already shown while the connection is made. Events are attached and timers enabled only
        ' after a successful connect, so the timers never poll flags that no event can set.
        Try
            MyLogger.Info("Establishing connection to PC-DMIS", "MyPcdConnect")

            If Not Await ModPcdFunctions.PcdConnectAsync() Then
                MyLogger.Error("Error connecting to PC-DMIS", Nothing, "MyPcdConnect")
                MessageBox.Show("Error accessing the PC-DMIS application.",
                               My.Application.Info.AssemblyName,
                               MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                ' The routine open at connect time is stored in PcdPart, so a later close event
                ' for it can be recognised by name.
                PcdPart = PcdApp.ActivePartProgram
                PcdAppEvents = PcdApp.ApplicationEvents
                MyLogger.Info("PC-DMIS connected successfully", "MyPcdConnect")
                EnableTimers()
            End If
        Catch ex As Exception
            MyLogger.Error($"Error connecting to PC-DMIS: {ex.Message}", ex.StackTrace, "MyPcdConnect")
        End Try
    End Sub

    ''' <summary>
    ''' Handles the probe loading process with enhanced error handling and UI management.
    ''' Uses proper initialization of PCD objects, safe command processing and clear error handling.
    ''' </summary>
    Private Sub TsBtnPcd_Click(sender As Object, e As EventArgs) Handles TsBtnPcd.Click
        ' Checks that the PC-DMIS process runs, reconnects when PcdApp is Nothing, clears the last
        ' comparison and reads the probes. The Finally restores the cursor on every path,
        ' including the early exit.
        Try
            MyLogger.Info("Probe loading started", "TsBtnPcd_Click")

            ' PC-DMIS Verbindung prüfen (ohne automatische Initialisierung)
            If Not ProcessActive("PCDLRN") Then
                MyLogger.Warning("PC-DMIS is not active", "TsBtnPcd_Click")
                MessageBox.Show("PC-DMIS is not active. Please start PC-DMIS first.",
                       My.Application.Info.AssemblyName,
                       MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' PCD-Verbindung herstellen
            If PcdApp Is Nothing Then
                ' Reconnection path: the wait cursor and status text are shown before the blocking
                ' GetObject and WaitUntilReady calls, so the user sees that the form is busy.
                MyLogger.Info("PcdApp is NULL - attempting reconnection", "TsBtnPcd_Click")

                Cursor = Cursors.WaitCursor

                ' The timers are enabled before the events are attached, which is harmless because
                ' the flags stay False until an event sets them.
                EnableTimers()

                ToolStripStatusLabel1.Text = "Connecting PC-DMIS..."

                ToolStrip1.Refresh()

                ' As in MyPcdConnect, PcdAppEvents is assigned so open and close events set the
                ' flags the timers poll.
                PcdApp = GetObject("", "PCDLRN.Application")
                ' Waits until PC-DMIS reports ready before the event object is taken from it.
                PcdApp.WaitUntilReady(60)
                PcdAppEvents = PcdApp.ApplicationEvents

            End If

            ' Ausfühen des Codes, wenn PcdApp gestartet ist
            If MissingProbes IsNot Nothing Then MissingProbes.Clear()

            ' Set again because the reconnection branch is skipped when PcdApp already exists.
            Cursor = Cursors.WaitCursor

            ToolStripStatusLabel1.Text = "Read probes from PC-DMIS..."

            ToolStrip1.Refresh()

            ' Probenlesen 
            If Not ReadProbesFromPcd() Then
                ' ReadProbesFromPcd has already shown its own message for most failures; this one
                ' adds a general warning and a status text.
                MyLogger.Error("Error loading probes", Nothing, "TsBtnPcd_Click")

                ToolStripStatusLabel1.Text = "Error during load probes."

                ToolStrip1.Refresh()

                MessageBox.Show("Probes could not be read.",
                   My.Application.Info.AssemblyName,
                   MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            MyLogger.Error($"Error during probe loading: {ex.Message}", ex.StackTrace, "TsBtnPcd_Click")
            MessageBox.Show($"Error starting probe loading: {ex.Message}",
                           My.Application.Info.AssemblyName,
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' UI zurücksetzen
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Reads probe and tip information from the active measurement routine in PC-DMIS.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Function ReadProbesFromPcd() As Boolean
        ' Probe file names in order of first appearance in the routine. It becomes the list box
        ' source, while the tips go into PcdProbesCollection.
        Dim pcdprobeLst As New List(Of String)

        ' PcdApp is hidden while the commands are walked, and the Finally makes it visible again
        ' on every return, both True and False.
        Try
            Cursor = Cursors.WaitCursor

            MyLogger.Info("ReadProbesFromPcd started", "ReadProbesFromPcd")

            ' Referenz auf den aktiven Part speichern (mit Error-Handling)
            If PcdPart Is Nothing Then
                ' An exception here is shown and logged but not returned. Execution goes on to
                ' read ActivePartProgram again below, where a Nothing routine ends the method.
                Try
                    PcdPart = PcdApp.ActivePartProgram
                    If PcdPart Is Nothing Then
                        MyLogger.Warning("No active measurement routine found", "ReadProbesFromPcd")
                        PcdApp.Visible = True
                        MessageBox.Show("No active measurement routine found.",
                               My.Application.Info.AssemblyName,
                               MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                    End If
                    MyLogger.Info($"Measurement routine found: {PcdPart.Name}", "ReadProbesFromPcd")
                Catch ex As Exception
                    MyLogger.Error($"Error loading measurement routine: {ex.Message}", ex.StackTrace, "ReadProbesFromPcd")
                    MessageBox.Show($"Error loading probes: {ex.Message}", My.Application.Info.AssemblyName,
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

            ' Both controls are unbound before the collection is replaced, so they never show a
            ' half-built list while the loop runs.
            LstBoxPcdProbes.DataSource = Nothing

            DataGvPcdTips.DataSource = Nothing

            ToolStripStatusLabel1.Text = "Read probes from PC-DMIS..."

            ToolStrip1.Refresh()

            PcdApp.Visible = False

            ' A fresh collection is used on each read, so tips from a previous routine never mix
            ' with the new ones.
            PcdProbesCollection = New CollectionProbes()

            ' Set PCD part object to active measurement routine
            PcdPart = PcdApp.ActivePartProgram

            If PcdPart Is Nothing Then
                MyLogger.Warning("Measurement routine is NULL", "ReadProbesFromPcd")
                PcdApp.Visible = True
                MessageBox.Show("No active measurement routine found.",
                       My.Application.Info.AssemblyName,
                       MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            ' Later JSON exports and the PC-DMIS JSON import place their files in this folder.
            MyTargetFolder = PcdPart.Path
            MyLogger.Debug($"Target folder set: {MyTargetFolder}", "ReadProbesFromPcd")


            ' Namen der Messroutine im Titel ergänzen
            If Not Text.Contains(PcdPart.Name) Then
                ' The routine name is appended only when it is not yet in the title, so repeated
                ' reads do not stack names. UpdateFormTitle resets the title when the routine
                ' closes.
                Text = $"{Text} --- {PcdPart.Name}"
            End If

            ' Commands-Collection abrufen
            PcdCmds = PcdPart.Commands

            ' NULL-Check
            If PcdCmds Is Nothing OrElse PcdCmds.Count = 0 Then
                ' A routine with no commands ends the read with False, leaving the controls
                ' unbound.
                MyLogger.Warning("No commands found in measurement routine", "ReadProbesFromPcd")
                MessageBox.Show("No commands found in the measurement routine.",
                       My.Application.Info.AssemblyName)
                Return False
            End If

            MyLogger.Info($"Number of commands: {PcdCmds.Count}", "ReadProbesFromPcd")

            ' The progress bar counts commands. Its value follows the loop index, from 1 up to
            ' Count, and is reset to 0 after sorting.
            ToolStripProgressBar1.Value = 0
            ToolStripProgressBar1.Maximum = PcdCmds.Count

            ' Each read starts with no probe loaded.
            MyLastReadProbe = Nothing

            ' The command collection is indexed from 1, as the loop bounds show.
            For i = 1 To PcdCmds.Count
                PcdCmd = PcdCmds.Item(i)
                PcdCmds.InsertionPointAfter(PcdCmd)

                ' Probeninformationen extrahieren
                If PcdCmd.IsLoadProbe Then
                    ' Active-tip commands are credited to the most recent load-probe command above
                    ' them. The field is reset before the loop, so a tip before any load-probe
                    ' command has no probe and is left out.
                    MyLastReadProbe = PcdCmd.LoadProbeCommand.FileName
                    ' A probe loaded by several load-probe commands is listed once. Its tips are
                    ' still all credited to it through MyLastReadProbe.
                    If Not pcdprobeLst.Contains(MyLastReadProbe) Then
                        pcdprobeLst.Add(MyLastReadProbe)
                        MyLogger.Debug($"Probe added: {MyLastReadProbe}", "ReadProbesFromPcd")
                    End If
                End If

                If PcdCmd.IsActiveTip Then
                    ' The processor adds the tip to PcdProbesCollection, which is passed in. The
                    ' probe name comes from the last load-probe command seen above in the loop.
                    _probeProcessor.ProcessActiveTipCommand(PcdCmd, MyLastReadProbe, PcdProbesCollection)
                End If

                ' The toolbar is refreshed on each command, so the progress bar moves during the
                ' loop even though the UI thread stays busy.
                ToolStripProgressBar1.Value = i
                ToolStrip1.Refresh()

            Next

            ' Liste sortieren
            ToolStripStatusLabel1.Text = "Sort probes..."
            ToolStrip1.Refresh()

            ' Sorted by Probe_ID only. OrderBy is a stable sort, so the tips of one probe keep the
            ' order of their commands in the routine.
            PcdProbesCollection = New CollectionProbes(PcdProbesCollection.OrderBy(Function(x) x.Probe_ID).ToList())
            MyLogger.Info($"Probes sorted: {PcdProbesCollection.Count} tips", "ReadProbesFromPcd")

            ' SplitterDistance an neue Daten anpassen
            AdjustSplitterDistanceByProbeRatio()

            ' DataGridView formatieren UND DataBinding ausführen
            FormatDataGridView(DataGvPcdTips)


            ' Programmabhängige Probenliste anzeigen
            LstBoxPcdProbes.DataSource = pcdprobeLst


            ' The status shows the tip count and the number of distinct probe names. For example,
            ' 12 tips from 3 probes when three load-probe file names were seen.
            ToolStripProgressBar1.Value = 0
            ToolStripStatusLabel1.Text = $"Successfully loaded: {PcdProbesCollection.Count} tips from {pcdprobeLst.Count} probes"
            ToolStrip1.Refresh()

            MyLogger.Info($"ReadProbesFromPcd completed: {PcdProbesCollection.Count} tips from {pcdprobeLst.Count} probes", "ReadProbesFromPcd")

            ' Only the success path returns True; each catch below logs, informs the user and
            ' returns False.
            Return True

        Catch NullRefEx As NullReferenceException
            ' Null references usually mean a PC-DMIS object such as the routine or a command
            ' became unavailable during the read.
            MyLogger.Error($"NullReferenceException: {NullRefEx.Message}", NullRefEx.StackTrace, "ReadProbesFromPcd")
            MessageBox.Show($"Error accessing PC-DMIS objects: {NullRefEx.Message}",
                           My.Application.Info.AssemblyName,
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch InvalidCastEx As InvalidCastException
            MyLogger.Error($"InvalidCastException: {InvalidCastEx.Message}", InvalidCastEx.StackTrace, "ReadProbesFromPcd")
            MessageBox.Show($"Error converting probe values: {InvalidCastEx.Message}",
                           My.Application.Info.AssemblyName,
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As Exception
            MyLogger.Error($"Error reading probes: {ex.Message}", ex.StackTrace, "ReadProbesFromPcd")
            MessageBox.Show($"Error reading probes: {ex.Message}{vbCrLf}{vbCrLf}Details: {ex.StackTrace}",
                           My.Application.Info.AssemblyName,
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            ' PcdApp can be Nothing here when the method failed before connecting, so the null
            ' check keeps the Finally from throwing.
            If PcdApp IsNot Nothing Then PcdApp.Visible = True
            Cursor = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' Verarbeitet einen Active-Tip-Befehl und fügt die Probe/Spitze zur Sammlung hinzu.
    ''' </summary>
    ''' <param name="cmd">Der zu verarbeitende Command</param>
    ''' <param name="lastProbeId">Die ID der zuletzt geladenen Probe</param>
    Private Sub ProcessActiveTipCommand(ByVal cmd As Command, ByVal lastProbeId As String)

        ' Adds one tip unless the same Probe_ID and tip ID pair is already in PcdProbesCollection,
        ' so a tip activated several times is listed once. The comparison uses String.Equals,
        ' which is case sensitive.
        Try
            ' Prüfen ob Probe bereits existiert
            If PcdProbesCollection.Any(Function(x) _
                x.Probe_ID.Equals(lastProbeId) AndAlso
                x.Tip_ID.Equals(cmd.ActiveTipCommand.TipID)) Then
                MyLogger.Debug($"Probe already exists: {lastProbeId} - {cmd.ActiveTipCommand.TipID}", "ProcessActiveTipCommand")
                Return
            End If

            ' Spitzendaten extrahieren
            Dim tipId As String = cmd.ActiveTipCommand.TipID
            ' ExtractTipData returns Nothing when it fails, and in that case nothing is added.
            Dim probeData As ClassProbe = ExtractTipData(cmd, lastProbeId, tipId)

            If probeData IsNot Nothing Then
                ' Zur Sammlung hinzufügen
                PcdProbesCollection.Add(probeData)
                MyLogger.Debug($"Tip added: {lastProbeId}/{tipId}", "ProcessActiveTipCommand")
            End If

        Catch ex As Exception
            ' The tip ID is read again in the handler, so the message names the tip that failed.
            MyLogger.Error($"Error processing tip {cmd.ActiveTipCommand.TipID}: {ex.Message}", ex.StackTrace, "ProcessActiveTipCommand")
            MessageBox.Show($"Error processing tips '{cmd.ActiveTipCommand.TipID}': {ex.Message}", My.Application.Info.AssemblyName)
        End Try
    End Sub

    ''' <summary>
    ''' Extrahiert Tip-Daten aus einem Command-Objekt und erstellt ein ClassProbe-Objekt.
    ''' </summary>
    ''' <param name="cmd">Das Command-Objekt der aktiven Spitze</param>
    ''' <param name="probeId">Die Probe-ID</param>
    ''' <param name="tipId">Die Tip-ID</param>
    ''' <returns>ClassProbe-Objekt oder Nothing bei Fehler</returns>
    Private Function ExtractTipData(ByVal cmd As Command, ByVal probeId As String, ByVal tipId As String) As ClassProbe
        ' Builds one ClassProbe from the command, the probe definition in the routine and the
        ' pieces of the tip ID. Any failure is logged and shown, and the method returns Nothing.
        Try
            ' Antastkopf-Objekt abrufen (mit NULL-Check)
            PcdProbes = PcdPart.Probes
            ' The ?. leaves PcdTip as Nothing when PcdProbe is Nothing. The diameter then falls
            ' back to the radius of the active-tip command.
            PcdProbe = PcdProbes.Item(probeId)
            PcdTip = PcdProbe?.Tips.Item(tipId)

            ' Spitzeninformationen auslesen
            Dim isFixedProbe As Boolean = tipId.Contains("TIP")
            ' Any tip ID that contains TIP is treated as a fixed probe; all other IDs are parsed
            ' as wrist tips. Example: "T1A90B180" splits into "", "1", "90", "180", giving
            ' Tip_Number 1, A 90, B 180 and C 0 because there is no fifth part.
            Dim tipParts() As String = ParseTipId(tipId, isFixedProbe)

            ' Vektoren zu Antasterschaft auslesen
            Dim vi, vj, vk As Double
            cmd.ActiveTipCommand.GetShankVector(vi, vj, vk)

            ' Diameter comes from the routine's tip definition when it exists, otherwise radius *
            ' 2 from the command. Missing index parts give 0. Angles are read with a decimal point
            ' whatever the regional settings. A non-numeric part makes CInt or Double.Parse throw,
            ' and the tip is then skipped.
            Dim newProbeTip As New ClassProbe With {
            .Probe_ID = probeId,
            .Tip_ID = tipId,
            .Tip_Diameter = If(PcdTip IsNot Nothing, PcdTip.diam, cmd.ActiveTipCommand.Radius * 2),
            .Tip_Number = If(tipParts.Length > 1, CInt(tipParts(1)), 0),
            .A = If(isFixedProbe, 0, If(tipParts.Length > 2, Double.Parse(tipParts(2), Globalization.CultureInfo.InvariantCulture), 0)),
            .B = If(isFixedProbe, 0, If(tipParts.Length > 3, Double.Parse(tipParts(3), Globalization.CultureInfo.InvariantCulture), 0)),
            .C = If(isFixedProbe, 0, If(tipParts.Length > 4, Double.Parse(tipParts(4), Globalization.CultureInfo.InvariantCulture), 0))
        }

            ' The logged diameter shows whether the routine's tip definition or radius * 2 from
            ' the command was used.
            MyLogger.Debug($"Tip data extracted: {probeId}/{tipId} (Diameter: {newProbeTip.Tip_Diameter})",
                              "ExtractTipData")

            Return newProbeTip


        Catch ex As Exception
            ' A message box is shown per failing tip, so a routine with many bad tip IDs shows
            ' many boxes during one read.
            MyLogger.Error($"Error extracting tip data: {ex.Message}", ex.StackTrace, "ExtractTipData")
            MessageBox.Show($"Error extracting tip data: {ex.Message}", My.Application.Info.AssemblyName)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Zerlegt eine Spitzen-ID in ihre Bestandteile.
    ''' </summary>
    ''' <remarks>
    ''' Spitzen-ID = Probentyp + tt + Spitzennummer + AxB + abcd
    ''' </remarks>
    ''' <param name="tipId">Die zu zerlegende Spitzen-ID</param>
    ''' <param name="isFixedProbe">True wenn es sich um einen Festantaster handelt, sonst False</param>
    ''' <returns>Ein Array mit den Bestandteilen der Spitzen-ID</returns>
    Private Function ParseTipId(ByVal tipId As String, ByVal isFixedProbe As Boolean) As String()
        ' Fixed-probe IDs are cut after their first three characters. For example, "TIP2" gives
        ' {"TIP", "2"}, which becomes Tip_Number 2 with A, B and C set to 0. Other IDs are split
        ' at the letters T, A, B and C, case sensitive. A leading T produces an empty first
        ' element, so the tip number sits at index 1.
        Try
            If isFixedProbe Then
                ' Festantaster
                ' Spitzen-ID = Probentyp + tt + Spitzennummer
                Dim parts() As String = {"TIP", tipId.Substring(3)}
                MyLogger.Debug($"Fixed probe parsed: {tipId}", "ParseTipId")
                Return parts
            Else
                ' Dreh-Schwenkkopf
                ' Spitzen-ID = Probentyp + tt + Spitzennummer + AxB + abcd
                Dim parts() As String = tipId.Split({"T"c, "A"c, "B"c, "C"c})
                MyLogger.Debug($"Wrist parsed: {tipId}", "ParseTipId")
                Return parts
            End If
        Catch ex As Exception
            MyLogger.Error($"Error parsing tip ID: {ex.Message}", ex.StackTrace, "ParseTipId")
            ' An empty array makes every length check in ExtractTipData fail, so such a tip gets
            ' Tip_Number 0 and angles 0 instead of being skipped.
            Return Array.Empty(Of String)()
        End Try
    End Function

    ''' <summary>
    ''' Formatiert eine DataGridView.
    ''' </summary>
    ''' <param name="grid">als DataGridView deklariertes Objekt</param>
    Private Sub FormatDataGridView(ByVal grid As Object)
        ' Binds the grid to its collection, sizes the columns, sets the bold centered header and
        ' rebalances the splitter. Both tip grids pass through here, so they always share one
        ' look.
        Try
            ' DataSource sollte bereits vor Aufruf dieser Methode gesetzt worden sein
            ' Aber als Fallback setzen wir sie auch hier
            If grid Is DataGvPcdTips Then
                ' grid is Object, so these member calls are late-bound and resolved at run time.
                ' The method binds the grid itself, so callers need not set DataSource first.
                grid.DataSource = PcdProbesCollection
                MyLogger.Debug($"DataGvPcdTips formatted: {PcdProbesCollection.Count} rows", "FormatDataGridView")
            ElseIf grid Is DataGvEbTips Then
                grid.DataSource = EbProbesCollection
                MyLogger.Debug($"DataGvEbTips formatted: {EbProbesCollection.Count} rows", "FormatDataGridView")
            End If

            ' Spaltenanpassung
            If grid.Columns.Count > 0 Then
                ' Ausrichtung der Spaltenbeschriftung und deren Inhalt
                grid.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                ' Column 0 is sized to its contents and column 1 takes the remaining width. The
                ' rest keep their sizing mode but get centered cells.
                grid.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                grid.ColumnHeadersDefaultCellStyle.Font = _gridHeaderFont
                ' The loop bound is the number of displayed columns, counted from index 0. The
                ' header alignment is set on every pass with the same value.
                For i As Integer = 0 To grid.Columns.GetColumnCount(DataGridViewElementStates.Displayed) - 1
                    grid.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    grid.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                Next i
            End If

            ' SplitterDistance anpassen
            AdjustSplitterDistanceByProbeRatio()

        Catch ex As Exception
            ' Formatting errors are shown, but the binding done above stays in place.
            MyLogger.Error($"Error formatting DataGridView: {ex.Message}", ex.StackTrace, "FormatDataGridView")
            MessageBox.Show($"Error formatting DataGridView: {ex.Message}", My.Application.Info.AssemblyName)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the probe replacement process in PC-DMIS with comprehensive error handling.
    ''' Implements proper initialization of PCD objects, safe command processing and clear error treatment.
    ''' </summary>
    Private Sub TsBtnTipChng_Click(sender As Object, e As EventArgs) Handles TsBtnTipChng.Click
        ' Declared outside the Try so the names stay in scope for the whole handler.
        Dim newProbe As String = Nothing
        Dim oldProbe As String = Nothing
        Dim replacementsCount As Integer = 0

        ' Needs both lists read and one entry selected in each. After a Yes confirmation, it
        ' renames every load-probe command that uses the old file name, then reads the routine
        ' again so the lists show the change.
        Try
            MyLogger.Info("Probe replacement started", "TsBtnTipChng_Click")

            ' Both list boxes must have entries, which means a PC-DMIS read or import and a HexMF
            ' read or import must both have run.
            If LstBoxPcdProbes.Items.Count = 0 OrElse LstBoxEbProbes.Items.Count = 0 Then
                MyLogger.Warning("Empty probe lists - replacement aborted", "TsBtnTipChng_Click")
                MessageBox.Show("Please read the probes from PC-DMIS and EB first..",
                              My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Auswahl überprüfen (nur wenn etwas ausgewählt ist)
            If LstBoxPcdProbes.SelectedIndex = -1 Then
                ' Selection is checked only after the list counts, so an empty list gets the more
                ' specific message above.
                MyLogger.Warning("No PC-DMIS probe selected", "TsBtnTipChng_Click")
                MessageBox.Show("Please select a PC-DMIS button from the list on the left.",
                           My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            If LstBoxEbProbes.SelectedIndex = -1 Then
                MyLogger.Warning("No EB probe selected", "TsBtnTipChng_Click")
                MessageBox.Show("Please select an EB button from the list on the button.",
                           My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Auswahl eines Antastkopfes aus 2 Listen
            oldProbe = LstBoxPcdProbes.SelectedItem.ToString()
            ' The new name is the HexMF or EB probe name exactly as it appears in the list box.
            newProbe = LstBoxEbProbes.SelectedItem.ToString()

            MyLogger.Info($"Probes selected: PC-DMIS='{oldProbe}' / EB='{newProbe}'", "TsBtnTipChng_Click")

            ' Identische Auswahl ist nicht sinnvoll
            If String.Equals(oldProbe, newProbe, StringComparison.OrdinalIgnoreCase) Then
                ' Compared case-insensitively, so names that differ only in case count as the same
                ' probe and nothing is replaced.
                MyLogger.Warning("Identical probes selected", "TsBtnTipChng_Click")
                MessageBox.Show("The selected probes are identical. Select different probes..",
                               My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Benutzer bestätigen lassen
            If MessageBox.Show($"Do you really want to replace the probe '{oldProbe}' with '{newProbe}'?",
                 My.Application.Info.AssemblyName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                MyLogger.Info("Probe replacement cancelled by user", "TsBtnTipChng_Click")
                Exit Sub
            End If

            ' ========================================
            ' INITIALISIERUNG DER PCD-OBJEKTE
            ' ========================================

            Cursor = Cursors.WaitCursor

            ' PC-DMIS is hidden while commands are edited, and the Finally shows it again even
            ' when an exception ends the loop.
            PcdApp.Visible = False

            ToolStripStatusLabel1.Text = $"Replace PC-DMIS probe '{oldProbe}' with '{newProbe}'..."

            ToolStrip1.Refresh()

            ' ========================================
            ' SCHRITT 2: COMMANDS ITERIEREN
            ' ========================================

            If PcdCmds IsNot Nothing Then
                ' Uses PcdCmds from the last ReadProbesFromPcd. If no read has run, the loop is
                ' skipped, replacementsCount stays 0, and the user gets the no-match message.
                For i As Integer = 1 To PcdCmds.Count
                    ' ========================================
                    ' SCHRITT 3: PCD COMMANDS REFERENZIEREN
                    ' ========================================
                    PcdCmd = PcdCmds.Item(i)

                    ' ========================================
                    ' SCHRITT 4: PRÜFEN UND ERSETZEN
                    ' ========================================
                    If PcdCmd.IsLoadProbe AndAlso
                   PcdCmd.LoadProbeCommand.FileName = oldProbe Then

                        ' Probenname ersetzen
                        PcdCmd.LoadProbeCommand.FileName = newProbe
                        ' Every matching load-probe command is renamed, not only the first. For
                        ' example, a routine that loads the old probe three times reports 3
                        ' replacements.
                        replacementsCount += 1

                    End If
                Next i
            End If

            ' ========================================
            ' SCHRITT 5: ERFOLGSBEHANDLUNG UND PROBEN NEU LADEN
            ' ========================================

            If replacementsCount > 0 Then
                ' After a successful rename, ReadProbesFromPcd rebuilds both PC-DMIS lists, so the
                ' new probe name and its tips appear in place of the old ones.
                MyLogger.Info($"Successfully replaced {replacementsCount} probe(s)", "TsBtnTipChng_Click")

                ToolStripStatusLabel1.Text = $"Success: {replacementsCount} probe command(s) replaced.."

                ToolStrip1.Refresh()

                ' Proben neu laden um die Änderungen anzuzeigen
                If Not ReadProbesFromPcd() Then
                    MyLogger.Warning("Error reloading probes after replacement", "TsBtnTipChng_Click")
                    MessageBox.Show("Error reloading buttons after replacement.",
                                   My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Else
                ' ========================================
                ' FEHLFALL: KEINE PROBE GEFUNDEN
                ' ========================================

                MyLogger.Warning($"No probe found for replacement: '{oldProbe}'", "TsBtnTipChng_Click")

                ' No command used the selected file name; the routine is left unchanged.
                MessageBox.Show($"No probe command found for '{oldProbe}'.",
                               My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Information)

                ToolStripStatusLabel1.Text = "Replacement aborted: No match found."

                ToolStrip1.Refresh()
            End If

        Catch ex As Exception
            ' ========================================
            ' GLOBALER FEHLER-HANDLER
            ' ========================================

            MyLogger.Error($"Error during probe replacement: {ex.Message}", ex.StackTrace, "TsBtnTipChng_Click")
            ' Commands renamed before the exception stay renamed, because there is no rollback.
            MessageBox.Show($"Error when replacing the probe: {ex.Message}",
                           My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)

            ToolStripStatusLabel1.Text = "Error during button replacement."

            ToolStrip1.Refresh()

        Finally
            ' ========================================
            ' UI UND PCD-OBJEKTE RÜCKSETZEN
            ' ========================================
            Cursor = Cursors.Default

            ' The same null check as in ReadProbesFromPcd, for the case where PcdApp was never
            ' set.
            If PcdApp IsNot Nothing Then PcdApp.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Exportiert die Antastkoepf im Serialisiertes JSON-Format
    ''' </summary>
    Private Sub TsBtnJsonExp_Click(sender As Object, e As EventArgs) Handles TsBtnJsonExp.Click

        ' Writes PcdProbesCollection as JSON next to the part program, under a name built from the
        ' routine name. The PC-DMIS import button later reads that file back.
        Dim tmpJsonFile As String

        Try
            MyLogger.Info("Export PC-DMIS probes to JSON started", "TsBtnJsonExp_Click")

            Cursor = Cursors.WaitCursor
            ToolStripStatusLabel1.Text = "Export PC-DMIS Probes to JSON file..."
            ToolStrip1.Refresh()
            ' DoEvents lets the wait cursor and the status text paint before the export blocks the
            ' UI thread.
            System.Windows.Forms.Application.DoEvents()

            ' Zielordner ermitteln, falls noch nicht gesetzt
            If MyTargetFolder Is Nothing Then
                ' Verbindung zu PC-DMIS herstellen, wenn es noch nicht geschehen ist
                If Not ModPcdFunctions.PcdConnect Then
                    MyLogger.Warning("PC-DMIS connection failed, cannot get target folder", "TsBtnPcdImport_Click")
                    MessageBox.Show("PC-DMIS connection failed, cannot get target folder.",
                                       My.Application.Info.AssemblyName,
                                       MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                ' When PcdApp is still Nothing after connecting, MyTargetFolder stays Nothing.
                If PcdApp IsNot Nothing Then
                    ModPcdFunctions.PcdPart = PcdApp.ActivePartProgram
                    MyTargetFolder = ModPcdFunctions.PcdPart.Path
                End If
            End If

            ' The parts are joined without a separator, so the file lands inside the folder only
            ' when MyTargetFolder ends with one. Example: folder "D:\Parts\" and routine "Housing"
            ' give "D:\Parts\PcdProbes_for_Housing.json", the same name that TsBtnPcdImport_Click
            ' builds with Path.Combine.
            tmpJsonFile = MyTargetFolder & "PcdProbes_for_" & ModPcdFunctions.PcdPart.Name & ".json"

            ' Export über ProbeFilesHandler
            If _filesHandler.ProbeExportToJson(PcdProbesCollection, tmpJsonFile) Then
                MyLogger.Info($"PC-DMIS probes export successful: {tmpJsonFile}", "TsBtnJsonExp_Click")
                ToolStripStatusLabel1.Text = "Export of PC-DMIS probes to JSON file completed."
                ToolStrip1.Refresh()
            End If

        Catch ex As Exception
            MyLogger.Error($"Error exporting PC-DMIS probes: {ex.Message}", ex.StackTrace, "TsBtnJsonExp_Click")
            MessageBox.Show($"Error during export of PC-DMIS probes: {ex.Message}", My.Application.Info.AssemblyName)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region "Handling PC-DMIS Events"

    Private Sub PcdAppEvents_OnClosePartProgram(PartProg As PartProgram) Handles PcdAppEvents.OnClosePartProgram
        ' Only the close of the routine stored in PcdPart sets the flag. Closing some other
        ' routine leaves the display alone.
        Try
            ' Sobald eine geöffnete Messroutine geschlossen wird, erfolgt der nachstehende Programmcode.
            If PcdPart IsNot Nothing AndAlso PartProg.Name = PcdPart.Name Then
                bPartClosed = True
                MyLogger.Info($"Measurement routine closed: {PartProg.Name}", "PcdAppEvents_OnClosePartProgram")
            End If
        Catch ex As Exception
            MyLogger.Error($"Error in OnClosePartProgram event: {ex.Message}", ex.StackTrace, "PcdAppEvents_OnClosePartProgram")
        End Try
    End Sub

    ''' <summary>
    ''' The timer stops itself while it works and is restarted in the Finally on every path. The
    ''' flag is cleared first, so a close event that arrives during the work is handled on the next
    ''' tick.
    ''' </summary>
    Private Sub TimerPartClosed_Tick(sender As Object, e As EventArgs) Handles TimerPartClosed.Tick
        Try
            If bPartClosed Then
                bPartClosed = False
                TimerPartClosed.Enabled = False

                ' Datenquellen leeren
                ClearPcdProbeDisplay()

                ' Formtitle aktualisieren
                UpdateFormTitle()

                ' The form title was reset by UpdateFormTitle just before, so the title and the
                ' status both show that no routine is loaded.
                ToolStripStatusLabel1.Text = "Measurement routine closed."

                ToolStrip1.Refresh()
                MyLogger.Info("UI cleared after measurement routine closed", "TimerPartClosed_Tick")
            End If
        Catch ex As Exception
            MyLogger.Error($"Error in TimerPartClosed_Tick: {ex.Message}", ex.StackTrace, "TimerPartClosed_Tick")
            MessageBox.Show($"Errors in processing the closed measurement routine: {ex.Message}", My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If TimerPartClosed.Enabled = False Then TimerPartClosed.Enabled = True
        End Try
    End Sub

    Private Sub PcdAppEvents_OnOpenPartProgram(PartProg As PartProgram) Handles PcdAppEvents.OnOpenPartProgram
        ' Any routine that opens sets the flag. The timer then reads whichever routine PC-DMIS
        ' reports as active.
        Try
            ' Sobald im PCD eine Messroutine geöffnet wird, erfolgt der nachstehende Programmcode .
            bPartOpened = True

            ToolStripStatusLabel1.Text = "Loading measurement routine..."

            ' The refresh makes the status text visible at once, before the timer starts the
            ' reload.
            ToolStrip1.Refresh()
            MyLogger.Info($"Measurement routine opened: {PartProg.Name}", "PcdAppEvents_OnOpenPartProgram")
        Catch ex As Exception
            MyLogger.Error($"Error in OnOpenPartProgram event: {ex.Message}", ex.StackTrace, "PcdAppEvents_OnOpenPartProgram")
        End Try
    End Sub

    Private Sub TimerPartOpened_Tick(sender As Object, e As EventArgs) Handles TimerPartOpened.Tick
        Try
            ' Same pattern as the close timer: stop, clear the flag, read the probes, and restart
            ' in the Finally.
            If bPartOpened Then
                bPartOpened = False
                TimerPartOpened.Enabled = False

                ' Neue Proben laden
                If Not ReadProbesFromPcd() Then
                    MyLogger.Warning("Error loading probes after opening", "TimerPartOpened_Tick")
                    MessageBox.Show("Probes could not be read.",
                                   My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ToolStripStatusLabel1.Text = "Error loading the probes."
                    ToolStrip1.Refresh()
                Else
                    MyLogger.Info("Probes successfully loaded after opening", "TimerPartOpened_Tick")
                    ToolStripStatusLabel1.Text = "Measurement routine loaded."
                    ToolStrip1.Refresh()
                End If
            End If
        Catch ex As Exception
            MyLogger.Error($"Error in TimerPartOpened_Tick: {ex.Message}", ex.StackTrace, "TimerPartOpened_Tick")
            MessageBox.Show($"Error loading the opened measurement routine: {ex.Message}",
                           My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ToolStripStatusLabel1.Text = "Error loading the measurement routine."
            ToolStrip1.Refresh()
        Finally
            If TimerPartOpened.Enabled = False Then TimerPartOpened.Enabled = True
        End Try
    End Sub

#End Region

#Region "Form Title Management"

    ''' <summary>
    ''' Aktualisiert den Form-Title.
    ''' </summary>
    Private Sub UpdateFormTitle()
        ' Rebuilds the title from the assembly name and version, dropping any routine name that
        ' ReadProbesFromPcd appended.
        Try
            Me.Text = $"{My.Application.Info.AssemblyName} Version {My.Application.Info.Version}"
            MyLogger.Debug("Form title updated", "UpdateFormTitle")
        Catch ex As Exception
            MyLogger.Error($"Error updating form title: {ex.Message}", ex.StackTrace, "UpdateFormTitle")
        End Try
    End Sub

#End Region

#Region "HexMF Verbindung"

    ''' <summary>
    ''' Baut die Verbindung zu HexMF auf und liest anschließend die Antastköpfe.
    ''' </summary>
    Private Async Sub TSBtnHexMFConnect_Click(sender As Object, e As EventArgs) Handles TSBtnHexMFConnect.Click
        ' Runs as Async Sub. Any previous connector is disposed first, then a new one connects
        ' within 30 s, and on success the probe read is started.
        Try
            ' Bestehende Verbindung freigeben
            If _connector IsNot Nothing Then
                Try
                    Await _connector.DisposeAsync()
                Catch ex As Exception
                    MyLogger.Error($"Error during HexMF connection: {ex.Message}", ex.StackTrace, "TsBtnHexMFConnect_Click")
                End Try
                _connector = Nothing
            End If

            ToolStripStatusLabel1.Text = "Connecting to HexMF..."
            ' The last comparison is cleared because the second list is about to be replaced.
            If MissingProbes IsNot Nothing Then MissingProbes.Clear()

            ' A new connector on each click, so nothing from an earlier session is reused.
            _connector = New HexMFConnector()

            ' Only a cancellation from this token counts as a timeout. Any other
            ' OperationCanceledException reaches the outer catch and is logged there.
            Using cts As New CancellationTokenSource(ConnectTimeout)
                Try
                    Await _connector.ConnectAsync(cts.Token)
                    MyLogger.Debug("HexMF connection established successfully", "TsBtnHexMFConnect_Click")
                Catch ex As OperationCanceledException When cts.IsCancellationRequested
                    MyLogger.Error($"HexMF connection timeout after {ConnectTimeout.TotalSeconds:F0} seconds: {ex.Message}", ex.StackTrace, "TsBtnHexMFConnect_Click")
                    MessageBox.Show($"Timeout: Connection aborted after {ConnectTimeout.TotalSeconds:F0} s.")
                    Exit Sub
                End Try
            End Using

            ' ConnectAsync can finish without throwing and still leave the connector unconnected;
            ' that case ends here with a log entry only.
            If Not _connector.IsConnected Then
                MyLogger.Error("HexMF connection failed: Not connected after ConnectAsync", Nothing, "TsBtnHexMFConnect_Click")
                Exit Sub
            End If

            ToolStripStatusLabel1.Text = "Connecting to HexMF successful."
            ' ReadProbesFromHexMF is Async Sub and is not awaited, so this handler returns while
            ' the probes are still loading. The loader disposes the connector itself.
            ReadProbesFromHexMF()

        Catch ex As Exception
            MyLogger.Error($"Error during HexMF connection: {ex.Message}", ex.StackTrace, "TsBtnHexMFConnect_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Liest die Antastköpfe und Spitzen aus HexMF und zeigt sie an.
    ''' </summary>
    Private Async Sub ReadProbesFromHexMF()
        ' The EB controls are unbound even when the connector check below fails, so the old second
        ' list disappears either way.
        DataGvEbTips.DataSource = Nothing
        LstBoxEbProbes.DataSource = Nothing

        If _connector Is Nothing OrElse Not _connector.IsConnected Then Exit Sub

        ToolStripStatusLabel1.Text = "Loading probes from HexMF..."

        Using cts As New CancellationTokenSource(LoadProbesTimeout)
            Try
                ' The returned list is only checked for Nothing. The tips themselves are read from
                ' _connector.Probes below.
                Dim loadedProbes As IReadOnlyList(Of LORROTIX.Probe) = Await _connector.LoadProbesAsync(cts.Token)

                If loadedProbes Is Nothing OrElse _connector.Probes Is Nothing Then
                    MyLogger.Warning("Loaded probes are null", "ReadProbesFromHexMF")
                    Exit Sub
                End If

                ' The existing collection is cleared and refilled in place rather than replaced.
                EbProbesCollection.Clear()
                Dim hexProbeNames As New List(Of String)(_connector.Probes.Count)

                For i As Integer = 0 To _connector.Probes.Count - 1
                    Dim hexProbe As LORROTIX.Probe = _connector.Probes(i)
                    ' Every probe is listed by its assembly name, including probes without tips.
                    hexProbeNames.Add(hexProbe.AssemblyName)

                    If hexProbe.Tips IsNot Nothing Then
                        For j As Integer = 0 To hexProbe.Tips.Count - 1
                            Dim hexTip As LORROTIX.Tip = hexProbe.Tips(j)
                            ' HexMF tips carry only A and B joint angles here, so C is always 0.
                            ' The diameter is the nominal diameter of the tip.
                            EbProbesCollection.Add(New ClassProbe With {
                                .Probe_ID = hexProbe.AssemblyName,
                                .Tip_ID = hexTip.Name,
                                .Tip_Number = hexTip.Number,
                                .A = hexTip.Joints.A,
                                .B = hexTip.Joints.B,
                                .C = 0,
                                .Tip_Diameter = hexTip.Diameter.Nominal
                            })
                        Next
                    End If
                Next

                ' FormatDataGridView binds the grid to EbProbesCollection again; the binding here
                ' only makes sure the data shows before the formatting runs.
                DataGvEbTips.DataSource = EbProbesCollection
                LstBoxEbProbes.DataSource = hexProbeNames

                ' The splitter is rebalanced inside FormatDataGridView and once more on the next
                ' line, both times with the final counts.
                FormatDataGridView(DataGvEbTips)
                AdjustSplitterDistanceByProbeRatio()

                MyLogger.Info($"Successfully loaded {EbProbesCollection.Count} tips from {hexProbeNames.Count} probes in HexMF", "ReadProbesFromHexMF")
                ToolStripStatusLabel1.Text = $"Successfully loaded {EbProbesCollection.Count} tips from {hexProbeNames.Count} probes in HexMF"

            Catch ex As OperationCanceledException When cts.IsCancellationRequested
                ' The timeout is reported, and the connector is still disposed below.
                MyLogger.Error($"Timeout: loading probes aborted after {LoadProbesTimeout.TotalSeconds:F0} s.", Nothing, "ReadProbesFromHexMF")
                MessageBox.Show($"Probe loading timeout after {LoadProbesTimeout.TotalSeconds:F0} seconds.",
                               My.Application.Info.AssemblyName,
                               MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MyLogger.Error($"Error loading probes from HexMF: {ex.Message}", ex.StackTrace, "ReadProbesFromHexMF")
                MessageBox.Show($"Error loading probes: {ex.Message}",
                               My.Application.Info.AssemblyName,
                               MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using

        ' Verbindung nach dem Lesen freigeben
        If _connector Is Nothing Then Exit Sub

        ' The field is cleared before the await, so a new connect click during disposal creates
        ' and keeps its own connector instead of losing it here.
        Dim oldConnector As HexMFConnector = _connector
        _connector = Nothing

        Try
            Await oldConnector.DisposeAsync()
        Catch ex As Exception
            MyLogger.Error($"Error disposing connector: {ex.Message}", ex.StackTrace, "ReadProbesFromHexMF")
        End Try
    End Sub

#End Region

#Region "Read and Write of JSON file - Port Probe information"

    ''' <summary>
    ''' Importiert die Antastkopfinformationen aus einer JSON-Datei.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TsBtnJsonImp_Click(sender As Object, e As EventArgs) Handles TsBtnJsonImp.Click
        ' Reads EbProbes.json from the application folder, the file that
        ' TsBtnExportIppProbes_Click writes, and shows it as the second list.
        Try
            MyLogger.Info("JSON import started", "TsBtnJsonImp_Click")
            ToolStripStatusLabel1.Text = "Import HexMF probes from JSON file..."
            ToolStrip1.Refresh()

            ' Bereinigung der Anzeige- und Datenquellen
            LstBoxEbProbes.DataSource = Nothing
            DataGvEbTips.DataSource = Nothing
            ' The last comparison is cleared because the second list is about to be replaced.
            If MissingProbes IsNot Nothing Then MissingProbes.Clear()
            Dim tmpEbProbelst As New List(Of String)

            ' Pfad zur JSON-Datei
            Dim jsonFilePath As String = Path.Combine(My.Application.Info.DirectoryPath, "EbProbes.json")
            ' Without the file, the EB controls stay unbound and EbProbesCollection keeps its
            ' previous contents.
            If Not File.Exists(jsonFilePath) Then
                MyLogger.Warning($"JSON file not found: {jsonFilePath}", "TsBtnJsonImp_Click")
                MessageBox.Show($"JSON file not found: {jsonFilePath}",
                               My.Application.Info.AssemblyName,
                               MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Einlesen über ProbeFilesHandler
            EbProbesCollection = _filesHandler.ReadFromJsonFile(Of CollectionProbes)(jsonFilePath)
            ' The count logged here is the number of tip entries in the file, not the number of
            ' distinct probes.
            MyLogger.Info($"JSON import successful: {EbProbesCollection.Count} probes", "TsBtnJsonImp_Click")

            ' Ausgeben der readOnly Spitzenliste
            For Each probe As ClassProbe In EbProbesCollection
                'Hinzufügen nur der AntastkopfId.
                tmpEbProbelst.Add(probe.Probe_ID)
            Next

            ' Eine Liste ohne Doppelte Namen
            Dim EbProbeLst = tmpEbProbelst.Distinct().ToList
            ' Distinct keeps the first occurrence of each name in file order, so the list box
            ' shows each probe once.
            LstBoxEbProbes.DataSource = EbProbeLst

            ' Binds DataGvEbTips to the new collection and formats it; the grid was left unbound
            ' above until now.
            FormatDataGridView(DataGvEbTips)
            AdjustSplitterDistanceByProbeRatio()

            ' tmpEbProbelst holds one entry per tip before Distinct, so the number reported here
            ' is the tip count.
            ToolStripStatusLabel1.Text = $"Import of HexMF probes from JSON file successful: {tmpEbProbelst.Count} probes read."
            ToolStrip1.Refresh()
        Catch ex As UnauthorizedAccessException
            MyLogger.Error($"Access denied: {ex.Message}", ex.StackTrace, "TsBtnJsonImp_Click")
            MessageBox.Show($"Access denied: {ex.Message}", My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As JsonException
            MyLogger.Error($"JSON error: {ex.Message}", ex.StackTrace, "TsBtnJsonImp_Click")
            MessageBox.Show($"JSON-Error: {ex.Message}", My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MyLogger.Error($"Error during JSON import: {ex.Message}", ex.StackTrace, "TsBtnJsonImp_Click")
            MessageBox.Show($"Error during Import: {ex.Message}",
                           My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Vergleich der Antastkopflisten (EB und PC-DMIS Antastköpfe)"

    ''' <summary>
    ''' Ermittelt alle PC-DMIS Antastköpfe, die in der EB-Liste nicht vorhanden sind.
    ''' </summary>
    ''' <param name="pcdProbesCollection">Verwendet werden alle PC-DMIS Antastköpfe.</param>
    ''' <param name="ebProbesCollection">Verwendet werden alle EB-Antastköpfe.</param>
    ''' <returns>Collection aller "fehlenden" Antastköpfe und/oder Spitzen.</returns>
    Private Function GetMissingProbes(pcdProbesCollection As CollectionProbes, ebProbesCollection As CollectionProbes) As CollectionProbes
        ' Builds a set of the EB keys, each made of Probe_ID, a dot and Tip_ID and compared
        ' case-insensitively. It then keeps every PC-DMIS tip whose key is not in that set.
        ' Example: PC-DMIS has "P1"/"T1A0B0" and "P1"/"T1A90B0", EB has only "p1"/"t1a0b0", so
        ' only the second tip is returned.
        Try
            MyLogger.Info("Probe comparison started", "GetMissingProbes")

            If pcdProbesCollection Is Nothing OrElse pcdProbesCollection.Count = 0 Then
                MyLogger.Warning("PC-DMIS probes collection is empty", "GetMissingProbes")
                ' An empty PC-DMIS list gives an empty result, since there is nothing that can be
                ' missing.
                Return New CollectionProbes()
            End If

            If ebProbesCollection Is Nothing OrElse ebProbesCollection.Count = 0 Then
                MyLogger.Info("EB probes collection is empty - all PC-DMIS probes returned as missing", "GetMissingProbes")
                ' With no EB tips, every PC-DMIS tip counts as missing; the result is a new
                ' collection, not the input itself.
                Return New CollectionProbes(pcdProbesCollection)
            End If

            ' Hash-Set aller existierenden EB-Probes für schnellen Lookup
            Dim existingEbProbes As New HashSet(Of String)(
                ebProbesCollection.Select(Function(x) x.Probe_ID & "." & x.Tip_ID _
                ).Distinct(), StringComparer.OrdinalIgnoreCase)

            ' Filter: Nur PCD-Probes, die nicht in existingEbProbes sind
            Dim missingProbesCollection As New CollectionProbes(
                pcdProbesCollection.Where(Function(probe) _
                    Not existingEbProbes.Contains(probe.Probe_ID & "." & probe.Tip_ID)).ToList()
            )

            MyLogger.Info($"Comparison completed: {missingProbesCollection.Count} missing probes found", "GetMissingProbes")
            Return missingProbesCollection

        Catch ex As Exception
            MyLogger.Error($"Error comparing probes: {ex.Message}", ex.StackTrace, "GetMissingProbes")
            ' On error an empty collection is returned, so callers see no missing tips instead of
            ' an exception.
            MessageBox.Show($"Errors when comparing probes: {ex.Message}", My.Application.Info.AssemblyName)
            Return New CollectionProbes()
        End Try
    End Function

    ''' <summary>
    ''' Vergleicht die EB-Liste mit den PC-DMIS Antastköpfen und markiert fehlende Spitzen.
    ''' </summary>
    Private Sub TsBtnCompare_Click(sender As Object, e As EventArgs) Handles TsBtnCompare.Click
        ' Both collections must hold tips. The difference is computed by the probe processor,
        ' stored in MissingProbes and painted into the PC-DMIS grid.
        Try
            MyLogger.Info("Probe comparison started", "TsBtnCompare_Click")
            ToolStripStatusLabel1.Text = "Probe comparison started..."
            ToolStrip1.Refresh()

            ' Prüfen, ob die Listen geladen sind
            If PcdProbesCollection Is Nothing OrElse PcdProbesCollection.Count = 0 Then
                MyLogger.Warning("PC-DMIS probes not loaded", "TsBtnCompare_Click")
                MessageBox.Show("Please read the probes from PC-DMIS first.",
                              My.Application.Info.AssemblyName,
                              MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            If EbProbesCollection Is Nothing OrElse EbProbesCollection.Count = 0 Then
                MyLogger.Warning("HexMF probes not loaded", "TsBtnCompare_Click")
                MessageBox.Show("Please read the HexMF probes first.",
                              My.Application.Info.AssemblyName,
                              MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Fehlende Spitzen ermitteln
            MissingProbes = _probeProcessor.GetMissingProbes(PcdProbesCollection, EbProbesCollection)

            ' Markiere die fehlenden Spitzen in der DataGridView
            HighlightMissingProbesInGrid()

            ' The status text and the log report the same count that printing and the missing-tips
            ' export will use.
            MyLogger.Info($"Comparison completed: {MissingProbes.Count} missing tips", "TsBtnCompare_Click")
            ToolStripStatusLabel1.Text = $"Missing tips: {MissingProbes.Count}"
            ToolStrip1.Refresh()

        Catch ex As Exception
            MyLogger.Error($"Error during probe comparison: {ex.Message}", ex.StackTrace, "TsBtnCompare_Click")
            MessageBox.Show($"Error: {ex.Message}",
                          My.Application.Info.AssemblyName)
        End Try
    End Sub


#End Region

#Region "Toolbars und SplitContainer"

    ''' <summary>
    ''' Switches the toolbar to fixed sizing at 100 px height, docked at the top, then sizes the
    ''' buttons from that height.
    ''' </summary>
    Private Sub ConfigureResponsiveToolbar()
        Try
            ' Disable Auto-Sizing für manuelle Größenanpassung
            With ToolStrip1
                .AutoSize = False
                .Dock = DockStyle.Top
                .GripStyle = ToolStripGripStyle.Visible
                ' Every button size in ResizeToolbarButtons is derived from this height.
                .Height = 100  ' Höhe der Toolbar
            End With

            ' Initiale Größenanpassung
            ResizeToolbarButtons()

            MyLogger?.Debug("Responsive toolbar configured", "ConfigureResponsiveToolbar")

        Catch ex As Exception
            MyLogger?.Error($"Error configuring responsive toolbar: {ex.Message}", ex.StackTrace, "ConfigureResponsiveToolbar")
        End Try
    End Sub

    ''' <summary>
    ''' Counts only ToolStripButtons; separators pass the outer type test but are not counted. With
    ''' no buttons, nothing is changed.
    ''' </summary>
    Private Sub ResizeToolbarButtons()
        Try
            ' Zähle die Buttons
            Dim visibleButtonCount As Integer = 0
            For Each item As Object In ToolStrip1.Items
                If TypeOf item Is ToolStripButton OrElse TypeOf item Is ToolStripSeparator Then
                    If TypeOf item Is ToolStripButton Then
                        visibleButtonCount += 1
                    End If
                End If
            Next

            If visibleButtonCount = 0 Then Exit Sub

            ' Berechne die Größe pro Button
            Dim toolbarHeight As Integer = ToolStrip1.Height - 10  ' -10 für Padding
            ' Example: height 100 gives toolbarHeight 90. With 9 buttons the width is 90 * 10 - 50
            ' = 850. Buttons become square, 90 x 90, with image-only display.
            Dim availableWidth As Integer = toolbarHeight * (visibleButtonCount + 1) - 50  ' -50 für Form Border und Legenden Icon
            ToolStrip1.Width = availableWidth

            ' Button-Größe: quadratisch
            Dim buttonSize As Integer = toolbarHeight
            ' Math.Max keeps icons at least 16 px when the toolbar is 26 px high or less.
            Dim iconSize As Integer = Math.Max(16, toolbarHeight) ' Icon in gleicher Größe wie Button

            ' Icon-Größe der Toolbar anpassen
            ToolStrip1.ImageScalingSize = New Size(iconSize, iconSize)

            ' Alle Buttons anpassen
            For Each item As Object In ToolStrip1.Items
                If TypeOf item Is ToolStripButton Then
                    Dim btn As ToolStripButton = CType(item, ToolStripButton)
                    btn.AutoSize = False
                    btn.Width = buttonSize
                    btn.Height = toolbarHeight
                    btn.DisplayStyle = ToolStripItemDisplayStyle.Image
                End If
            Next

            MyLogger?.Debug($"Toolbar resized: width={buttonSize}, height={toolbarHeight}, iconSize={iconSize}",
                          "ResizeToolbarButtons")

        Catch ex As Exception
            MyLogger?.Error($"Error resizing toolbar buttons: {ex.Message}", ex.StackTrace, "ResizeToolbarButtons")
        End Try
    End Sub

    ''' <summary>
    ''' WinForms raises ResizeEnd after the user finishes moving as well as resizing the window, so
    ''' the position is saved after a drag too. Both splitters are reset to half height, and the
    ''' saved values are what FormMain_Load restores.
    ''' </summary>
    Private Sub FormMain_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        Try
            ' Update SplitContainer2 (panel 1 and 2) when Form is resized
            SplitContainer2.SplitterDistance = SplitContainer2.Height \ 2

            ' Update SplitContainer3 (panel 1 and 2) when Form is resized
            SplitContainer3.SplitterDistance = SplitContainer3.Height \ 2

            ' Toolbar-Buttons neu berechnen
            ResizeToolbarButtons()

            ' Größe des Formulars in den Einstellungen speichern
            My.Settings.FormMainHeight = Me.Size.Height
            ' Values are saved as read from the form, and FormMain_Load checks them again on the
            ' next start.
            My.Settings.FormMainWidth = Me.Size.Width

            ' Position des Formulars in den Einstellungen speichern
            My.Settings.FormMainLeft = Me.Location.X
            My.Settings.FormMainTop = Me.Location.Y

            ' Einstellungen speichern
            My.Settings.Save()
            MyLogger.Debug($"Window settings saved: {Me.Size}", "FormMain_ResizeEnd")

        Catch ex As Exception
            MyLogger.Error($"Error saving window settings: {ex.Message}", ex.StackTrace, "FormMain_ResizeEnd")
        End Try
    End Sub

#End Region

#Region "Export Probe Objetc to Json File"

    ''' <summary>
    ''' Exportiert HexMF Probe Objects to Json File
    ''' </summary>
    Private Sub TsBtnExportIppProbes_Click(sender As Object, e As EventArgs) Handles TsBtnExportIppProbes.Click
        ' Writes EbProbesCollection to EbProbes.json in the application folder, the file
        ' TsBtnJsonImp_Click reads, so a HexMF read can be reused later without a connection.
        Try
            MyLogger.Info("Export HexMF probes started", "TsBtnExportIppProbes_Click")
            Cursor = Cursors.WaitCursor
            ToolStripStatusLabel1.Text = "Export of HexMF probes to JSON file..."
            ToolStrip1.Refresh()
            ' DoEvents lets the wait cursor and the status text paint before the export blocks the
            ' UI thread.
            System.Windows.Forms.Application.DoEvents()

            ' Pfad zur EbProbes.json Datei
            Dim tmpJsonFile As String = My.Application.Info.DirectoryPath & "\EbProbes.json"

            ' Export über ProbeFilesHandler
            If _filesHandler.ProbeExportToJson(EbProbesCollection, tmpJsonFile) Then
                MyLogger.Info($"HexMF probes exported successfully: {tmpJsonFile}", "TsBtnExportIppProbes_Click")
                ToolStripStatusLabel1.Text = $"Export of HexMF probes to JSON file completed: {tmpJsonFile}"
                ToolStrip1.Refresh()
            End If

        Catch ex As Exception
            MyLogger.Error($"Error exporting HexMF probes: {ex.Message}", ex.StackTrace, "TsBtnExportIppProbes_Click")
            MessageBox.Show("Error during export of HexMF probes.",
                           My.Application.Info.AssemblyName,
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region "Printing Functionality"

    ''' <summary>
    ''' Handles the Print button click event.
    ''' </summary>
    ''' <param name="sender">The sender of the event</param>
    ''' <param name="e">Event arguments</param>
    Private Sub TsBtnPrint_Click(sender As Object, e As EventArgs) Handles TsBtnPrint.Click
        ' The dialog picks which of the three collections to print. The current PcdPart is passed
        ' along with it.
        Try
            MyLogger.Info("Print operation started", "TsBtnPrint_Click")

            ' Show selection dialog
            Dim selectedType As PrintingManager.PrintCollectionType? = _printingManager.ShowPrintSelectionDialog()

            ' A cancelled dialog returns no value, and then nothing is printed.
            If selectedType.HasValue Then
                ' Determine which collection to print
                Dim collection As CollectionProbes = Nothing

                ' The chosen collection is passed as is; it may be empty, or Nothing after
                ' ClearPcdProbeDisplay.
                Select Case selectedType.Value
                    Case PrintingManager.PrintCollectionType.MissingProbes
                        collection = MissingProbes
                    Case PrintingManager.PrintCollectionType.PcdProbes
                        collection = PcdProbesCollection
                    Case PrintingManager.PrintCollectionType.EbProbes
                        collection = EbProbesCollection
                End Select

                ' Print with current PCD part reference
                _printingManager.PrintProbeCollection(selectedType.Value, collection, PcdPart, My.Application.Info.AssemblyName)
            End If

        Catch ex As Exception
            MyLogger.Error($"Error during print operation: {ex.Message}", ex.StackTrace, "TsBtnPrint_Click")
        End Try
    End Sub

#End Region


#Region "Export missing EB Tips"

    ''' <summary>
    ''' Exportiert die fehlenden EB Tips in JSON-Format
    ''' </summary>
    Private Sub TsBtnEBJsonExport_Click(sender As Object, e As EventArgs) Handles TsBtnEBJsonExport.Click
        ' Writes a copy of MissingProbes to MissingTips.json in the routine folder on a
        ' thread-pool task, so the window stays responsive while the file is written.
        Try
            ' Zielordner-Prüfung
            If String.IsNullOrEmpty(MyTargetFolder) Then
                MessageBox.Show("Please load a measurement routine first.", My.Application.Info.AssemblyName)
                Exit Sub
            End If

            ' Validation: Check if MissingProbes exist
            If MissingProbes Is Nothing Or MissingProbes.Count = 0 Then
                ' With no comparison result there is nothing to write, and only the status bar
                ' says so.
                ToolStripStatusLabel1.Text = "No missing EB tips to export"
                MyLogger.Warning("No missing EB tips to export", "TsBtnEBJsonExport_Click")
                Exit Sub
            End If

            MyLogger.Info("Export missing EB tips started", "TsBtnEBJsonExport_Click")
            ToolStripStatusLabel1.Text = "Export missing EB tips in JSON-File..."
            ToolStrip1.Refresh()

            ' The missing tips and the file are taken now, so a read or import that clears
            ' MissingProbes while the task runs does not change what is written.
            Dim tipsToExport As New CollectionProbes(MissingProbes)
            ' Joined without a separator, like the PC-DMIS export path, so MyTargetFolder must end
            ' with a path separator for the file to land inside that folder.
            Dim tmpJsonFile As String = MyTargetFolder & "MissingTips.json"

            ' Execute export in an async task
            Task.Run(Sub()
                         ' The task is not awaited, so the handler returns at once. Errors inside
                         ' it are caught here, and Me.Invoke moves the status update and the
                         ' message box onto the UI thread.
                         Try
                             ' Export über ProbeFilesHandler
                             If _filesHandler.ProbeExportToJson(tipsToExport, tmpJsonFile) Then
                                 MyLogger.Info($"Missing EB tips export successful: {tmpJsonFile}", "TsBtnEBJsonExport_Click")

                                 ' Update UI when done
                                 Me.Invoke(Sub()
                                               ToolStripStatusLabel1.Text = "Export missing EB tips in JSON-File completed."
                                           End Sub)
                             End If
                         Catch ex As Exception
                             MyLogger.Error($"Error exporting missing EB tips: {ex.Message}", ex.StackTrace, "TsBtnEBJsonExport_Click")
                             Me.Invoke(Sub()
                                           MessageBox.Show($"Error: {ex.Message}", My.Application.Info.AssemblyName)
                                       End Sub)
                         End Try
                     End Sub)

        Catch ex As Exception
            ' Only errors raised before the task starts reach this catch.
            MyLogger.Error($"Error exporting missing EB tips: {ex.Message}", ex.StackTrace, "TsBtnEBJsonExport_Click")
            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Konfiguriert die ToolStrip-Steuerelemente und deren Abmessungen für eine optimale Layout-Darstellung und Responsiveness.
    ''' </summary>
    Private Sub ConfigureToolStrip()
        ' Fixed layout: a 65 px toolbar with 5 px padding, 32 px icons and 55 x 55 px buttons,
        ' independent of the form width.
        Try
            ' Feste Größen für die Toolbar
            With ToolStrip1
                .AutoSize = False
                .Height = 65
                .ImageScalingSize = New Size(32, 32)
                .Padding = New Padding(5, 5, 5, 5)

                ' Jeden Button skalieren
                For Each item As Object In ToolStrip1.Items
                    If TypeOf item Is ToolStripButton Then
                        Dim btn As ToolStripButton = CType(item, ToolStripButton)
                        btn.AutoSize = False
                        btn.Width = 55
                        btn.Height = 55
                    End If
                Next
            End With

            MyLogger.Debug("ToolStrip configured", "ConfigureToolStrip")

        Catch ex As Exception
            MyLogger.Error($"Error configuring ToolStrip: {ex.Message}", ex.StackTrace, "ConfigureToolStrip")
        End Try
    End Sub

#Region "Form Resize Handler"

    ''' <summary>
    ''' Handles form resize events to update toolbar layout.
    ''' Neuberechnung nur bei einer Breitenänderung von mehr als 50 Pixeln.
    ''' </summary>
    Private Sub FormMain_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' A Static local keeps LastWidth between calls. The layout is recomputed only when the
        ' width moved more than 50 px since the last recompute: from 800, a change to 830 is
        ' ignored, while 860 recomputes and stores 860. The first call starts from 0, so it always
        ' recomputes.
        Try
            Static LastWidth As Integer = 0

            ' Nur bei signifikanter Größenänderung neu berechnen
            If Math.Abs(Me.Width - LastWidth) > 50 Then
                LastWidth = Me.Width
                ResizeToolbarButtons()
            End If

        Catch ex As Exception
            MyLogger.Error($"Error handling form resize: {ex.Message}", ex.StackTrace, "FormMain_Resize")
        End Try
    End Sub

    ''' <summary>
    ''' Handles SplitContainer2 splitter movement to synchronize SplitContainer3.
    ''' Keeps both split containers aligned vertically.
    ''' </summary>
    Private Sub SplitContainer2_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitContainer2.SplitterMoved
        ' Keeps the two splitters at the same distance, so the PC-DMIS and EB panels stay level.
        SplitContainer3.SplitterDistance = SplitContainer2.SplitterDistance
    End Sub

    ''' <summary>
    ''' Handles SplitContainer3 splitter movement to synchronize SplitContainer2.
    ''' Keeps both split containers aligned vertically.
    ''' </summary>
    Private Sub SplitContainer3_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitContainer3.SplitterMoved
        ' Mirror of the handler above, for moves of the other splitter.
        SplitContainer2.SplitterDistance = SplitContainer3.SplitterDistance
    End Sub

#End Region

#Region "PC Importer"

    ''' <summary>
    ''' Reads PcdProbes_for_&lt;routine&gt;.json from the routine folder, the file
    ''' TsBtnJsonExp_Click writes, and shows it as the PC-DMIS list in place of a live read.
    ''' </summary>
    Private Sub TsBtnPcdImport_Click(sender As Object, e As EventArgs) Handles TsBtnPcdImport.Click
        Try
            MyLogger.Info("PC-DMIS JSON import started", "TsBtnPcdImport_Click")
            ToolStripStatusLabel1.Text = "Import PC-DMIS probes from JSON file..."
            ToolStrip1.Refresh()

            ' Bereinigung der Anzeige- und Datenquellen
            LstBoxPcdProbes.DataSource = Nothing
            DataGvPcdTips.DataSource = Nothing
            ' The last comparison is cleared because the PC-DMIS list is about to be replaced.
            If MissingProbes IsNot Nothing Then MissingProbes.Clear()
            Dim tmpPcdProbelst As New List(Of String)

            ' Zielordner ermitteln, falls noch nicht gesetzt
            If MyTargetFolder Is Nothing Then
                ' Verbindung zu PC-DMIS herstellen, wenn es noch nicht geschehen ist.
                If Not ModPcdFunctions.PcdConnect() Then
                    MyLogger.Warning("PC-DMIS connection failed, cannot get target folder", "TsBtnPcdImport_Click")
                    MessageBox.Show("PC-DMIS connection failed, cannot get target folder.",
                                  My.Application.Info.AssemblyName,
                                  MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                If PcdApp IsNot Nothing Then
                    ModPcdFunctions.PcdPart = PcdApp.ActivePartProgram
                    ' PcdPart and ModPcdFunctions.PcdPart are the same reference, set on the line
                    ' above.
                    MyTargetFolder = PcdPart.Path
                End If
            End If

            ' Without a folder no file name can be built, so the import ends quietly.
            If MyTargetFolder Is Nothing Then Exit Sub

            ' Path.Combine adds the separator, so this name matches the exported file when
            ' MyTargetFolder ends with a separator.
            Dim tmpPcdAntProbeJsonFile As String = Path.Combine(MyTargetFolder, $"PcdProbes_for_{PcdPart.Name}.json")
            If Not File.Exists(tmpPcdAntProbeJsonFile) Then
                MyLogger.Warning($"JSON file not found: {tmpPcdAntProbeJsonFile}", "TsBtnPcdImport_Click")
                MessageBox.Show($"JSON file not found: {tmpPcdAntProbeJsonFile}",
                              My.Application.Info.AssemblyName,
                              MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' The imported collection replaces the live PC-DMIS list. Comparison and printing then
            ' work on the file's contents.
            PcdProbesCollection = _filesHandler.ReadFromJsonFile(Of CollectionProbes)(tmpPcdAntProbeJsonFile)
            MyLogger.Info($"PC-DMIS JSON import successful: {PcdProbesCollection.Count} probes", "TsBtnPcdImport_Click")

            ' Ausgeben der readOnly Spitzenliste
            For Each probe As ClassProbe In PcdProbesCollection
                'Hinzufügen nur der AntastkopfId.
                tmpPcdProbelst.Add(probe.Probe_ID)
            Next

            ' Eine Antastkopfliste ohne Doppelte Namen
            Dim PcdProbeLst = tmpPcdProbelst.Distinct().ToList
            LstBoxPcdProbes.DataSource = PcdProbeLst

            ' FormatDataGridView binds DataGvPcdTips to the imported collection and rebalances the
            ' splitter.
            FormatDataGridView(DataGvPcdTips)
            ToolStripStatusLabel1.Text = $"Import of PC-DMIS probes from JSON file successful: {PcdProbeLst.Count} probes read."
            ToolStrip1.Refresh()

        Catch ex As UnauthorizedAccessException
            MyLogger.Error($"Access denied: {ex.Message}", ex.StackTrace, "TsBtnPcdImport_Click")
            MessageBox.Show($"Access denied: {ex.Message}",
                          My.Application.Info.AssemblyName,
                          MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As JsonException
            MyLogger.Error($"JSON error: {ex.Message}", ex.StackTrace, "TsBtnPcdImport_Click")
            MessageBox.Show($"JSON-Error: {ex.Message}",
                          My.Application.Info.AssemblyName,
                          MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MyLogger.Error($"Error during PC-DMIS JSON import: {ex.Message}", ex.StackTrace, "TsBtnPcdImport_Click")
            MessageBox.Show($"Error during PC-DMIS JSON import: {ex.Message}",
                          My.Application.Info.AssemblyName,
                          MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Log Maintenance"

    ''' <summary>
    ''' Löscht alte Log-Einträge, die älter als die angegebene Anzahl von Tagen sind.
    ''' </summary>
    ''' <param name="logFilePath">Pfad zur Log-Datei</param>
    ''' <param name="daysToKeep">Anzahl der Tage, die behalten werden sollen</param>
    Private Sub CleanOldLogEntries(logFilePath As String, daysToKeep As Integer)
        ' Keeps only lines dated on or after now minus daysToKeep. Lines without a recognised date
        ' are kept. Example with 3 days: at 10:00 on the 10th the cutoff is 10:00 on the 7th. A
        ' line dated the 7th parses as midnight and is dropped, while one dated the 8th is kept.
        Try
            If Not File.Exists(logFilePath) Then Exit Sub

            Dim cutoffDate As DateTime = DateTime.Now.AddDays(-daysToKeep)
            ' Multi-line entries such as stack traces have no date on their later lines, so those
            ' lines stay even when their dated first line is removed.
            Dim lines() As String = File.ReadAllLines(logFilePath)
            Dim newLines As New List(Of String)

            ' Log-Einträge mit Datum filtern
            ' Erwartet Format: "[2026-01-10 14:32:15]" oder "2026-01-10 14:32:15 |"
            For Each line As String In lines
                If TryExtractDateFromLogEntry(line, cutoffDate) Then
                    newLines.Add(line)
                End If
            Next

            ' Datei nur neu schreiben, wenn Inhalt vorhanden
            If newLines.Count > 0 Then
                ' The file is rewritten only with the kept lines. When nothing is kept, the file
                ' is deleted below instead of being left empty.
                File.WriteAllLines(logFilePath, newLines)
                MyLogger?.Debug($"Old log entries deleted. Kept {newLines.Count} entries.", "CleanOldLogEntries")
            Else
                File.Delete(logFilePath)
                MyLogger?.Debug("All log entries were older than retention period - file deleted.", "CleanOldLogEntries")
            End If

        Catch ex As Exception
            MyLogger?.Warning($"Error cleaning old log entries: {ex.Message}", "CleanOldLogEntries")
        End Try
    End Sub

    ''' <summary>
    ''' Extrahiert das Datum aus einer Log-Zeile und prüft, ob es nicht vor dem Cutoff-Datum liegt.
    ''' </summary>
    Private Function TryExtractDateFromLogEntry(logLine As String, cutoffDate As DateTime) As Boolean
        ' Tries each pattern in order and uses the first one whose date parses. Year-first dates
        ' may have a leading bracket. Slash dates are read with the invariant culture, so the
        ' first number is the month.
        Try
            ' Regex-Muster für gängige Datums-Formate in Log-Dateien
            Dim patterns() As String = {
            "^\[?(\d{4}-\d{2}-\d{2})",              ' 2026-01-10 oder [2026-01-10
            "^(\d{2}/\d{2}/\d{4})"                   ' 01/10/2026
        }

            For Each pattern As String In patterns
                Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(logLine, pattern)
                If match.Success Then
                    Dim logDate As DateTime
                    ' A match that fails to parse, for example month 13, falls through to the next
                    ' pattern and finally to the keep result.
                    If DateTime.TryParse(match.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, logDate) Then
                        ' Log-Eintrag behalten, wenn Datum nicht vor dem Cutoff-Datum liegt
                        Return logDate >= cutoffDate
                    End If
                End If
            Next

            ' Kein Datum gefunden? Behalten (Sicherheit)
            Return True

        Catch ex As Exception
            Return True  ' Bei Fehler: Zeile behalten
        End Try
    End Function

#End Region


#Region "Helper: Adjust SplitterDistance based on probe ratio"
    ''' <summary>
    ''' Passt den SplitterDistance im SplitContainer3 an das Verhältnis
    ''' zwischen der Anzahl der PC-DMIS Probes und der EB Probes an.
    ''' Der Container teilt seine Höhe so auf, dass jedes Panel proportional zur Anzahl seiner Probes zugeteilt wird.
    ''' </summary>
    Private Sub AdjustSplitterDistanceByProbeRatio()
        ' Splits SplitContainer3 by the share of PC-DMIS tips among all tips, held between 20 %
        ' and 80 %, and then keeps at least 50 px for each panel. Example: 30 PC-DMIS tips, 10 EB
        ' tips and height 400 give ratio 0.75 and distance 300. With 90 and 10 tips, the ratio 0.9
        ' is capped at 0.8, giving 320.
        Try
            ' A zero height during layout would make the clamping below meaningless, so the method
            ' waits for a real size.
            If SplitContainer3 Is Nothing OrElse SplitContainer3.Height <= 0 Then Exit Sub

            ' Anzahl der Probes abrufen
            Dim pcdCount As Integer = If(PcdProbesCollection IsNot Nothing, PcdProbesCollection.Count, 0)
            Dim ebCount As Integer = If(EbProbesCollection IsNot Nothing, EbProbesCollection.Count, 0)

            ' Verhältnis berechnen (Standardwert: 50/50 falls beide Null sind)
            Dim ratio As Double = 0.5
            Dim totalCount As Integer = pcdCount + ebCount

            If totalCount > 0 Then
                ' In VB, / on two Integers gives a Double, so the ratio keeps its fraction.
                ratio = pcdCount / totalCount
            End If

            ' Sicherstellen, dass kein Panel zu klein wird (mind. 20% und max. 80%)
            ratio = Math.Max(0.2, Math.Min(0.8, ratio))

            ' SplitterDistance berechnen (Panel1 = PCD, Panel2 = EB)
            Dim newDistance As Integer = CInt(SplitContainer3.Height * ratio)

            ' Sicherstellen, dass beide Panels mindestens 50 Pixel hoch sind
            newDistance = Math.Max(50, Math.Min(SplitContainer3.Height - 5 - 50, newDistance))

            ' The 5 px subtracted above leaves room for the splitter bar itself, under the 50 px
            ' minimum for the lower panel.
            SplitContainer3.SplitterDistance = newDistance

            MyLogger.Debug($"SplitterDistance adjusted based on ratio - PCD: {pcdCount}, EB: {ebCount}, Ratio: {ratio:P}",
                          "AdjustSplitterDistanceByProbeRatio")

        Catch ex As Exception
            MyLogger.Error($"Error adjusting splitter distance: {ex.Message}", ex.StackTrace, "AdjustSplitterDistanceByProbeRatio")
        End Try
    End Sub
#End Region

#Region "Helper: Highlight Missing Probes in DataGvPcdTips"
    ''' <summary>
    ''' Markiert alle Spitzen, die in der MissingProbes-Collection vorhanden sind,
    ''' in der DataGvPcdTips DataGridView farbig (gelb).
    ''' Die Suche erfolgt durch Vergleich von Probe_ID und Tip_ID.
    ''' </summary>
    Private Sub HighlightMissingProbesInGrid()
        ' Matches grid rows to MissingProbes by a key of Probe_ID and Tip_ID, compared
        ' case-insensitively. Matching rows are painted yellow, and all other rows with both IDs
        ' are set back to white.
        Try
            ' Validierung
            If MissingProbes Is Nothing OrElse MissingProbes.Count = 0 Then
                MyLogger.Debug("No missing probes to highlight", "HighlightMissingProbesInGrid")
                Exit Sub
            End If

            ' A grid unbound by ClearPcdProbeDisplay has no rows, so nothing is painted.
            If DataGvPcdTips Is Nothing OrElse DataGvPcdTips.Rows.Count = 0 Then
                MyLogger.Debug("DataGvPcdTips is empty", "HighlightMissingProbesInGrid")
                Exit Sub
            End If

            ' Setzen fehlender Positionen in der Tips DataGridView
            Dim missingSet As New HashSet(Of String)(
                MissingProbes.Select(Function(x) $"{x.Probe_ID}|{x.Tip_ID}"),
                StringComparer.OrdinalIgnoreCase)

            ' Counts painted rows for the debug log only.
            Dim highlightCount As Integer = 0

            ' Durchlaufen aller Zeilen in der DataGridView
            For rowIndex As Integer = 0 To DataGvPcdTips.Rows.Count - 1
                ' Cells are read by the column names Probe_ID and Tip_ID, which come from binding
                ' the grid to ClassProbe objects.
                Dim row As DataGridViewRow = DataGvPcdTips.Rows(rowIndex)

                ' Extrahieren Antastkopf- und Spitzen-ID aus der Zeile
                Dim probeID As String = If(row.Cells("Probe_ID")?.Value?.ToString(), "")
                Dim tipID As String = If(row.Cells("Tip_ID")?.Value?.ToString(), "")

                ' Prüfung, ob diese Spitze in der missingSet vorhanden ist
                If Not String.IsNullOrEmpty(probeID) AndAlso Not String.IsNullOrEmpty(tipID) Then
                    Dim key As String = $"{probeID}|{tipID}"

                    ' Resetting non-matching rows to white removes the yellow left by an earlier
                    ' comparison. Rows with an empty ID keep whatever color they had.
                    If missingSet.Contains(key) Then
                        ' Farbig hervorheben: Gelb
                        row.DefaultCellStyle.BackColor = Color.Yellow
                        highlightCount += 1
                    Else
                        ' Hintergrund zurücksetzen (falls vorher gefärbt)
                        row.DefaultCellStyle.BackColor = Color.White
                    End If
                End If
            Next

            ' Forces a repaint so the new colors show at once.
            DataGvPcdTips.Refresh()
            MyLogger.Debug($"Highlighted {highlightCount} missing probes in DataGvPcdTips", "HighlightMissingProbesInGrid")

        Catch ex As Exception
            MyLogger.Error($"Error highlighting missing probes: {ex.Message}", ex.StackTrace, "HighlightMissingProbesInGrid")
        End Try
    End Sub
#End Region

End Class
