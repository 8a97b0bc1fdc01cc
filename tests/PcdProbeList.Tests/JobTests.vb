Imports System.Drawing.Printing
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>One test a job, clicking FormMain's toolbar as a user does.</summary>
Public Class JobTests
  Inherits FormTest

  Private Sub LoadBoth()
    Start()
    Main.TsBtnPcd.PerformClick()
    Main.TSBtnHexMFConnect.PerformClick()
    WaitFor(Function() Main.LstBoxEbProbes.Items.Count > 0)
  End Sub

  ''' <summary>
  ''' Joins probe and tip as "probe/tip", for example "FIXED_STAR_3X10/TIP2", so one equality
  ''' assertion checks both the order and the pairing.
  ''' </summary>
  Private Function Ids(tips As IEnumerable(Of ClassProbe)) As String()
    Return tips.Select(Function(t) $"{t.Probe_ID}/{t.Tip_ID}").ToArray()
  End Function

  ''' <summary>
  ''' Settings.Default is one shared instance for the whole process, so this test sets each value it
  ''' relies on instead of trusting what an earlier test left behind.
  ''' </summary>
  <Test>
  Public Sub Start_RestoresTheSavedBoundsOr800x600_AndShowsTheVersion()
    Dim settings As Global.PcdProbeList.My.MySettings = Global.PcdProbeList.My.MySettings.Default
    ' A width and height of 0 stand for no saved bounds, and the form is expected to fall back to
    ' 800×600 without showing a message.
    settings.FormMainWidth = 0
    settings.FormMainHeight = 0
    Start()
    Assert.That(Main.Size, [Is].EqualTo(New Size(800, 600)))
    Assert.That(Main.Text, [Is].EqualTo(BaseTitle()))
    Assert.That(Messages, [Is].Empty)
    ' The second start reads the four values just set, so Bounds must match them exactly: left 30,
    ' top 40, 900 wide and 700 high.
    CloseProgram()
    settings.FormMainWidth = 900
    settings.FormMainHeight = 700
    settings.FormMainLeft = 30
    settings.FormMainTop = 40
    Start()
    Assert.That(Main.Bounds, [Is].EqualTo(New Rectangle(30, 40, 900, 700)))
  End Sub

  ''' <summary>
  ''' Under de-DE the current culture writes decimal commas, and the last assertion of this test
  ''' depends on that.
  ''' </summary>
  <Test, SetCulture("de-DE")>
  Public Sub PcDmisButton_ListsTheRoutinesProbes_AndItsTipsSorted()
    Start()
    Main.TsBtnPcd.PerformClick()
    ' The list is expected in the order the routine loads its probes. The grid below is sorted by
    ' probe and then tip ID, so PH10M_TP20_2X20 comes first here but its tips come last there.
    Assert.That(Names(Main.LstBoxPcdProbes), [Is].EqualTo({"PH10M_TP20_2X20", "FIXED_STAR_3X10", "PH10M_SP25_4X50"}))
    ' The second activation of PH10M_TP20_2X20/T1A0B0 is left out.
    Dim rows As List(Of ClassProbe) = Tips(Main.DataGvPcdTips)
    ' Six rows from three probes. Within one probe the IDs run T1A0B0, T1A90B-90, T1A90B90, so "-"
    ' sorts ahead of "9".
    Assert.That(Ids(rows), [Is].EqualTo({"FIXED_STAR_3X10/TIP1", "FIXED_STAR_3X10/TIP2", "PH10M_SP25_4X50/T1A45B180",
                                          "PH10M_TP20_2X20/T1A0B0", "PH10M_TP20_2X20/T1A90B-90", "PH10M_TP20_2X20/T1A90B90"}))
    Assert.That(rows(1).ToString(), [Is].EqualTo("FIXED_STAR_3X10; TIP2;2; 0, 0, 0; 3;"))
    ' A wrist ID T1A90B-90 gives number 1, A 90, B -90 and C 0, since it has no C part. Its
    ' diameter 2 again comes from doubling the radius.
    Assert.That(rows(4).ToString(), [Is].EqualTo("PH10M_TP20_2X20; T1A90B-90;1; 90, -90, 0; 2;"))
    ' Reading a routine appends " --- " and the routine's file name, without its extension, to the
    ' base title.
    Assert.That(Main.Text, [Is].EqualTo(BaseTitle() & " --- Housing_OP10"))
    ' Read again: a tip ahead of every load-probe command belongs to no probe, and an angle's
    ' decimal point holds in a culture with decimal commas.
    File.WriteAllLines(Routine, {"TIP/T1A0B0, SHANKIJK=0, 0, 1, RADIUS=1", "LOADPROBE/P2", "TIP/T1A22.5B-90, SHANKIJK=1, 0, 0, RADIUS=1"})
    Main.TsBtnPcd.PerformClick()
    ' Only P2's tip remains. "22.5" in the ID is parsed with a decimal point yet shown as "22,5"
    ' under de-DE, and radius 1 gives diameter 2.
    Assert.That(Tips(Main.DataGvPcdTips).Select(Function(t) t.ToString()), [Is].EqualTo({"P2; T1A22.5B-90;1; 22,5, -90, 0; 2;"}))
  End Sub

  <Test>
  Public Sub PcDmisButton_AfterALateStartOfPcDmis_ConnectsAndSeesTheRoutineClose()
    StandIns.StopPcdlrn()
    Try
      Start()
    Finally
      StandIns.StartPcdlrn()
    End Try
    ' Start's WaitFor also ends once a second message arrives, which is how this start returns
    ' without a connection.
    Assert.That(Messages, [Is].EqualTo({"The PCDLRN process is not active. Please start the application first.",
                                        "Error accessing the PC-DMIS application."}))
    ' The button connects now that the process runs again, so a late start of PC-DMIS needs no
    ' restart of the program.
    Main.TsBtnPcd.PerformClick()
    Assert.That(Main.LstBoxPcdProbes.Items.Count, [Is].EqualTo(3))
    File.Delete(Routine)
    Assert.That(WaitFor(Function() Main.LstBoxPcdProbes.Items.Count = 0), "close not seen")
  End Sub

  <Test>
  Public Sub HexMFButton_FillsTheEBListAndGridFromTheStore_AndLeavesThemEmptyWithoutOne()
    Dim store As String = Environment.GetEnvironmentVariable("HEXMF_PROBES")
    Environment.SetEnvironmentVariable("HEXMF_PROBES", store & ".none")
    Start()
    Main.TSBtnHexMFConnect.PerformClick()
    ' The failure shows up only in the log, and only after the click returns, hence the wait.
    Assert.That(WaitFor(Function() File.ReadAllText(LogFile).Contains("HexMF connection failed")))
    ' A failed connection leaves neither the list nor the grid with any rows.
    Assert.That(Main.LstBoxEbProbes.Items.Count + Main.DataGvEbTips.Rows.Count, [Is].EqualTo(0))
    Environment.SetEnvironmentVariable("HEXMF_PROBES", store)
    Main.TSBtnHexMFConnect.PerformClick()
    Assert.That(WaitFor(Function() Main.LstBoxEbProbes.Items.Count > 0))
    ' EB probes are expected in the store's order, not sorted.
    Assert.That(Names(Main.LstBoxEbProbes), [Is].EqualTo({"PH10M_TP20_2X20", "FIXED_STAR_3X10", "PH10M_TP20_3X30"}))
    ' Five tips come from the store. T1A45B180 on PH10M_TP20_3X30 reads as number 1, A 45 and B
    ' 180.
    Assert.That(Tips(Main.DataGvEbTips).Select(Function(t) t.ToString()), [Is].EqualTo({
      "PH10M_TP20_2X20; T1A0B0;1; 0, 0, 0; 2;", "PH10M_TP20_2X20; T1A90B90;1; 90, 90, 0; 2;", "FIXED_STAR_3X10; TIP1;1; 0, 0, 0; 3;",
      "PH10M_TP20_3X30; T1A0B0;1; 0, 0, 0; 3;", "PH10M_TP20_3X30; T1A45B180;1; 45, 180, 0; 3;"}))
  End Sub

  <Test>
  Public Sub Compare_CountsAndHighlightsTheTipsMissingInEB()
    LoadBoth()
    Main.TsBtnCompare.PerformClick()
    ' Of the six PC-DMIS tips, three have no EB tip with the same probe and tip ID: TIP2 on the
    ' star, T1A90B-90 on PH10M_TP20_2X20, and T1A45B180. EB holds T1A45B180 only under
    ' PH10M_TP20_3X30, so a match needs both IDs.
    Assert.That(Main.ToolStripStatusLabel1.Text, [Is].EqualTo("Missing tips: 3"))
    Dim rows As DataGridViewRow() = Main.DataGvPcdTips.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToArray()
    Dim yellow As IEnumerable(Of ClassProbe) = rows.Where(Function(r) r.DefaultCellStyle.BackColor = Color.Yellow).Select(Function(r) CType(r.DataBoundItem, ClassProbe))
    Assert.That(Ids(yellow), [Is].EqualTo({"FIXED_STAR_3X10/TIP2", "PH10M_SP25_4X50/T1A45B180", "PH10M_TP20_2X20/T1A90B-90"}))
    ' The other three rows are set to white, so after a comparison all six rows carry an explicit
    ' colour.
    Assert.That(rows.Count(Function(r) r.DefaultCellStyle.BackColor = Color.White), [Is].EqualTo(3))
  End Sub

  <Test>
  Public Sub CompExport_WritesTheMissingTipsIntoTheRoutinesFolder()
    LoadBoth()
    Main.TsBtnCompare.PerformClick()
    ' The export follows the comparison because it writes the tips the comparison found missing.
    Main.TsBtnEBJsonExport.PerformClick()
    ' The export finishes after the click returns, and this status text marks its end.
    Assert.That(WaitFor(Function() Main.ToolStripStatusLabel1.Text = "Export missing EB tips in JSON-File completed."))
    Dim written As List(Of ClassProbe) = JsonConvert.DeserializeObject(Of List(Of ClassProbe))(File.ReadAllText(Path.Combine(Folder, "MissingTips.json")))
    Assert.That(Ids(written), [Is].EqualTo({"FIXED_STAR_3X10/TIP2", "PH10M_SP25_4X50/T1A45B180", "PH10M_TP20_2X20/T1A90B-90"}))
  End Sub

  <Test>
  Public Sub Print_DrawsEveryRowOverSeveralPagesAboveTheFooter_AndEachRenderingStartsAtTheFirstRow()
    ' One probe with 60 tips, A running from 0 to 59, which is too many rows for one page.
    File.WriteAllLines(Routine, {"LOADPROBE/P1"}.Concat(Enumerable.Range(0, 60).Select(Function(a) $"TIP/T1A{a}B0, SHANKIJK=0, 0, 1, RADIUS=1")))
    Start()
    Main.TsBtnPcd.PerformClick()
    Dim pages As New List(Of Integer)
    Dim footerInk As Integer = 0
    OnDialog = Sub(dialog)
                 Dim preview As PrintPreviewDialog = TryCast(dialog, PrintPreviewDialog)
                 If preview IsNot Nothing Then
                   ' Printing the same document twice checks that a second rendering starts again
                   ' at the first row instead of continuing where the first ended. Each pass
                   ' should give two pages.
                   For pass As Integer = 1 To 2
                     Dim controller As New PreviewPrintController()
                     preview.Document.PrintController = controller
                     preview.Document.Print()
                     pages.Add(controller.GetPreviewPageInfo().Length)
                     ' The footer's line, 60 above the sheet's bottom edge, holds only the total at its left end.
                     For Each page As Bitmap In controller.GetPreviewPageInfo().Select(Function(p) p.Image)
                       ' Counts dark pixels in a band 15 pixels high, starting 60 above the bottom
                       ' edge and skipping the left 300 pixels where the total is drawn. Any ink
                       ' there means a row reached the footer.
                       footerInk += Enumerable.Range(300, page.Width - 300).Sum(Function(x) Enumerable.Range(page.Height - 60, 15).Count(Function(y) page.GetPixel(x, y).GetBrightness() < 0.5))
                     Next
                   Next
                   preview.Close()
                 ElseIf dialog.Text = "Select Collection to Print" Then
                   ' Picks the PC-DMIS collection in the program's selection dialog before
                   ' printing.
                   dialog.Controls.OfType(Of RadioButton)().Single(Function(r) r.Text = "PC-DMIS Probes").Checked = True
                   dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                 Else
                   ' Any other dialog is accepted with its default button.
                   dialog.AcceptButton.PerformClick()
                 End If
               End Sub
    Main.TsBtnPrint.PerformClick()
    Assert.That(pages, [Is].EqualTo({2, 2}))
    Assert.That(footerInk, [Is].EqualTo(0), "a row drawn over the footer")
    ' The log holds one "rendered successfully" entry per page. Reversing and taking four gives
    ' the two pages of the second pass, then the two pages of the first.
    Dim drawn As Integer() = Regex.Matches(File.ReadAllText(LogFile), "rendered successfully: (\d+) probes drawn").Cast(Of Match)().
                             Select(Function(m) CInt(m.Groups(1).Value)).Reverse().Take(4).ToArray()
    ' Each pass must draw all 60 rows across its two pages, however the rows are split between
    ' them.
    Assert.That({drawn(0) + drawn(1), drawn(2) + drawn(3)}, [Is].EqualTo({60, 60}))
  End Sub

  <Test>
  Public Sub PrintSelection_HandsOnTheChosenCollection_AndReportsAnEmptyOne()
    LoadBoth()
    ' Each choice goes through the print path once. Every other dialog is cancelled, so nothing is
    ' actually printed.
    For Each choice As String In {"Missing Probes", "PC-DMIS Probes", "HexMF (EB) Probes"}
      OnDialog = Sub(dialog)
                   If dialog.Text = "Select Collection to Print" Then
                     dialog.Controls.OfType(Of RadioButton)().Single(Function(r) r.Text = choice).Checked = True
                     dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                   Else
                     dialog.DialogResult = DialogResult.Cancel
                   End If
                 End Sub
      Main.TsBtnPrint.PerformClick()
    Next
    ' No comparison ran, so the missing collection is empty. Only that choice brings a message.
    Assert.That(Messages, [Is].EqualTo({"There are no missingprobes available for printing."}))
    ' The other two choices reach printing with six PC-DMIS tips and five EB tips, which the log
    ' counts as probes.
    Assert.That(File.ReadAllText(LogFile), Does.Contain("started for PcdProbes: 6 probes").And.Contain("started for EbProbes: 5 probes"))
  End Sub

  <Test>
  Public Sub PcdExport_WritesTheRoutinesTips_AndPcdImportReadsThemBack()
    Start()
    Main.TsBtnPcd.PerformClick()
    Main.TsBtnJsonExp.PerformClick()
    ' The export file name is built from the routine name, and the file is placed in the routine's
    ' folder.
    Dim file As String = Path.Combine(Folder, "PcdProbes_for_Housing_OP10.json")
    Dim written As List(Of ClassProbe) = JsonConvert.DeserializeObject(Of List(Of ClassProbe))(IO.File.ReadAllText(file))
    ' The file holds the grid's rows in the grid's order.
    Assert.That(Ids(written), [Is].EqualTo(Ids(Tips(Main.DataGvPcdTips))))
    ' Dropping the first two rows removes both FIXED_STAR_3X10 tips. The import must then show
    ' only the other two probes and four tips.
    IO.File.WriteAllText(file, JsonConvert.SerializeObject(written.Skip(2)))
    Main.TsBtnPcdImport.PerformClick()
    Assert.That(Names(Main.LstBoxPcdProbes), [Is].EqualTo({"PH10M_SP25_4X50", "PH10M_TP20_2X20"}))
    Assert.That(Ids(Tips(Main.DataGvPcdTips)), [Is].EqualTo(Ids(written.Skip(2))))
  End Sub

  <Test>
  Public Sub HexMFExport_WritesEbProbesBesideTheProgram_AndHexMFImportReadsThemBack()
    ' The file is deleted first, so reading it below proves this run wrote it. It goes to the
    ' program's folder, not the routine's.
    Dim file As String = Path.Combine(ProgramFolder, "EbProbes.json")
    IO.File.Delete(file)
    LoadBoth()
    Main.TsBtnExportIppProbes.PerformClick()
    Dim written As List(Of ClassProbe) = JsonConvert.DeserializeObject(Of List(Of ClassProbe))(IO.File.ReadAllText(file))
    Assert.That(Ids(written), [Is].EqualTo(Ids(Tips(Main.DataGvEbTips))))
    ' The first three EB tips are the two of PH10M_TP20_2X20 and TIP1 of FIXED_STAR_3X10.
    IO.File.WriteAllText(file, JsonConvert.SerializeObject(written.Take(3)))
    ' The import replaces the EB list and grid rather than adding to them.
    Main.TsBtnJsonImp.PerformClick()
    Assert.That(Names(Main.LstBoxEbProbes), [Is].EqualTo({"PH10M_TP20_2X20", "FIXED_STAR_3X10"}))
    Assert.That(Ids(Tips(Main.DataGvEbTips)), [Is].EqualTo(Ids(written.Take(3))))
  End Sub

  <Test>
  Public Sub ReplaceInPcd_RewritesTheChosenProbesLoadCommands_AndReloads()
    LoadBoth()
    Main.LstBoxPcdProbes.SelectedItem = "PH10M_TP20_2X20"
    Main.LstBoxEbProbes.SelectedItem = "PH10M_TP20_3X30"
    ' Reply "Yes" answers the confirmation box, whose text is asserted below.
    Reply = "Yes"
    Main.TsBtnTipChng.PerformClick()
    Assert.That(Messages, [Is].EqualTo({"Do you really want to replace the probe 'PH10M_TP20_2X20' with 'PH10M_TP20_3X30'?"}))
    ' The new probe takes the old one's place in the list, so the order is kept.
    Assert.That(Names(Main.LstBoxPcdProbes), [Is].EqualTo({"PH10M_TP20_3X30", "FIXED_STAR_3X10", "PH10M_SP25_4X50"}))
    ' The three tips that belonged to PH10M_TP20_2X20 now appear under the new name. Only the load
    ' commands change, and the rewritten routine is read again.
    Assert.That(Tips(Main.DataGvPcdTips).Where(Function(t) t.Probe_ID = "PH10M_TP20_3X30").Count(), [Is].EqualTo(3))
  End Sub

  <Test>
  Public Sub RoutineClosed_ClearsListGridAndTitle_AndRoutineOpened_ReadsItAgain()
    Start()
    Main.TsBtnPcd.PerformClick()
    File.Delete(Routine)
    Assert.That(WaitFor(Function() Main.LstBoxPcdProbes.Items.Count = 0 AndAlso Main.Text = BaseTitle()), "close not seen")
    ' Closing unbinds the grid rather than leaving an empty list bound to it.
    Assert.That(Main.DataGvPcdTips.DataSource, [Is].Null)
    ' Copying the sample back raises the open event on the next poll, and the program reads the
    ' routine without any button click.
    File.Copy(Path.Combine(ProgramFolder, "sample", "Housing_OP10.txt"), Routine)
    Assert.That(WaitFor(Function() Main.LstBoxPcdProbes.Items.Count = 3), "open not seen")
    Assert.That(Tips(Main.DataGvPcdTips).Count, [Is].EqualTo(6))
  End Sub

  <Test>
  Public Sub ResizeEnd_SavesSizeAndPosition()
    Start()
    Main.Bounds = New Rectangle(20, 30, 1000, 760)
    ' Calling the protected OnResizeEnd raises ResizeEnd, as the end of a drag would.
    GetType(Form).GetMethod("OnResizeEnd", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main, {EventArgs.Empty})
    Dim settings As Global.PcdProbeList.My.MySettings = Global.PcdProbeList.My.MySettings.Default
    ' Reload drops unsaved values held in memory, so the assertion passes only if the handler
    ' saved them.
    settings.Reload()
    Assert.That({settings.FormMainLeft, settings.FormMainTop, settings.FormMainWidth, settings.FormMainHeight}, [Is].EqualTo({20, 30, 1000, 760}))
  End Sub

  <Test>
  Public Sub Close_HandsThePcDmisObjectsToPcdRelease()
    Start()
    Main.TsBtnPcd.PerformClick()
    ' Closing the form after a routine was read hands the PC-DMIS objects it holds to PcdRelease.
    Main.Close()
    ' Mono's ReleaseComObject refuses objects that are not COM, so PcdRelease reports the first one.
    Assert.That(Messages, Has.Exactly(1).StartWith("Error releasing COM objects: Value must be a Com object."))
    ' The close entry is still logged after the release error.
    Assert.That(File.ReadAllText(LogFile), Does.Contain("[INFO] [FormMain_Closing] ========== Application closed =========="))
  End Sub

  <Test>
  Public Sub Log_WritesTimeLevelAndSource_AndStartDropsEntriesOlderThanThreeDays()
    ' Dates are written in both forms the test expects the trimming to read: bracketed "yyyy-MM-dd
    ' HH:mm:ss" and "MM/dd/yyyy".
    Dim today As Date = Date.Now
    Dim old As Date = today.AddDays(-10)
    Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
    ' A line without a date is kept, as are both dated lines from today.
    Dim kept As String() = {"   at a stack trace line without a date",
                            $"[{today:yyyy-MM-dd HH:mm:ss}] [INFO] recent",
                            today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & " recent"}
    ' The ten-day-old lines come first, so the kept lines must move up while keeping their order.
    File.WriteAllLines(LogFile, {$"[{old:yyyy-MM-dd HH:mm:ss}] [INFO] old",
                                 old.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & " old"}.Concat(kept))
    Start()
    Dim lines As String() = File.ReadAllLines(LogFile)
    ' The three kept lines come first, in their order, and the new start entry follows them.
    Assert.That(lines.Take(3), [Is].EqualTo(kept))
    Assert.That(lines(3), Does.Match("^\[\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\] \[INFO\] \[FormMain_Load\] =+ Application started =+$"))
  End Sub
End Class
