Imports System.Configuration
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms
Imports CsDmisBackend
Imports CsHMFConnect

' ============================================================================
' PRINTING MANAGER SERVICE CLASS
' ============================================================================
Public Class PrintingManager
    ''' <summary>
    ''' Types of collections that can be printed
    ''' </summary>
    Public Enum PrintCollectionType
        MissingProbes = 0
        PcdProbes = 1
        EbProbes = 2
    End Enum

    Private _logger As SimpleLogger

    ''' <summary>
    ''' Index of the first probe row to draw on the next page
    ''' </summary>
    Private _nextRowIndex As Integer

    ''' <summary>
    ''' Initializes the PrintingManager with a logger instance.
    ''' </summary>
    Public Sub New(logger As SimpleLogger)
        _logger = logger
    End Sub

    ''' <summary>
    ''' Shows a radio button dialog to select which probe collection to print.
    ''' A form is created programmatically with three radio buttons (Missing probes, PC-DMIS probes, HexMF (EB) probes)
    ''' and OK/Cancel buttons.
    ''' </summary>
    ''' <returns>The selected collection type, or Nothing if cancelled</returns>
    Public Function ShowPrintSelectionDialog() As PrintCollectionType?
        ' Builds a modal chooser on the fly. Returns a value only when OK is pressed, and Nothing
        ' on Cancel, on closing the window or on any exception.
        Try
            _logger.Info("Displaying print selection dialog", "ShowPrintSelectionDialog")

            ' The fixed size and dialog border keep the hard-coded control positions below in
            ' view.
            Dim selectionForm As New Form() With {
                .Text = "Select Collection to Print",
                .Width = 300,
                .Height = 200,
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False
            }
            _logger.Debug("Print selection form created and configured", "ShowPrintSelectionDialog")

            ' RadioButton 1: Missing probes
            Dim radioMissingProbes As New RadioButton() With {
                .Text = "Missing Probes",
                .Location = New Point(20, 20),
                .Width = 200,
                .Checked = True
            }
            _logger.Debug("RadioButton 'Missing Probes' created", "ShowPrintSelectionDialog")

            ' RadioButton 2: PC-DMIS probes
            Dim radioPcdProbes As New RadioButton() With {
                .Text = "PC-DMIS Probes",
                .Location = New Point(20, 50),
                .Width = 200
            }
            _logger.Debug("RadioButton 'PC-DMIS Probes' created", "ShowPrintSelectionDialog")

            ' RadioButton 3: HexMF (EB) probes
            Dim radioEbProbes As New RadioButton() With {
                .Text = "HexMF (EB) Probes",
                .Location = New Point(20, 80),
                .Width = 200
            }
            _logger.Debug("RadioButton 'HexMF (EB) Probes' created", "ShowPrintSelectionDialog")

            ' Button OK
            Dim btnOK As New Button() With {
                .Text = "OK",
                .Location = New Point(50, 120),
                .Width = 80,
                .DialogResult = DialogResult.OK
            }
            _logger.Debug("OK button created", "ShowPrintSelectionDialog")

            ' Button Cancel
            Dim btnCancel As New Button() With {
                .Text = "Cancel",
                .Location = New Point(150, 120),
                .Width = 80,
                .DialogResult = DialogResult.Cancel
            }
            _logger.Debug("Cancel button created", "ShowPrintSelectionDialog")

            ' Add all controls to the form
            selectionForm.Controls.Add(radioMissingProbes)
            selectionForm.Controls.Add(radioPcdProbes)
            selectionForm.Controls.Add(radioEbProbes)
            selectionForm.Controls.Add(btnOK)
            selectionForm.Controls.Add(btnCancel)
            _logger.Debug("All controls added to print selection form", "ShowPrintSelectionDialog")

            ' Show dialog and determine selection. A form shown modally is not disposed on close; the
            ' radio buttons keep their state once it is.
            Dim selectionResult As DialogResult = selectionForm.ShowDialog()
            selectionForm.Dispose()
            If selectionResult = DialogResult.OK Then
                ' Missing Probes starts checked, and radio buttons in one container exclude each
                ' other, so OK always matches one branch here.
                If radioMissingProbes.Checked Then
                    _logger.Info("Print selection: Missing probes", "ShowPrintSelectionDialog")
                    Return PrintCollectionType.MissingProbes
                ElseIf radioPcdProbes.Checked Then
                    _logger.Info("Print selection: PC-DMIS probes", "ShowPrintSelectionDialog")
                    Return PrintCollectionType.PcdProbes
                ElseIf radioEbProbes.Checked Then
                    _logger.Info("Print selection: HexMF probes", "ShowPrintSelectionDialog")
                    Return PrintCollectionType.EbProbes
                End If
            End If

            _logger.Info("Print selection cancelled by user", "ShowPrintSelectionDialog")
            ' For the nullable return type this gives a value with HasValue = False, which is how
            ' callers detect a cancel.
            Return Nothing
        Catch ex As Exception
            _logger.Error($"Error in print selection dialog: {ex.Message}", ex.StackTrace, "ShowPrintSelectionDialog")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shows printer configuration and selection dialog using Windows PrintDialog
    ''' </summary>
    ''' <returns>Configured PrintDocument or Nothing if cancelled</returns>
    Public Function ShowPrinterSelectionDialog() As PrintDocument
        Try
            _logger.Info("Displaying printer selection dialog", "ShowPrinterSelectionDialog")

            ' The dialog writes the chosen printer and settings into this document's
            ' PrinterSettings, so the same instance is handed back.
            Dim doc As New PrintDocument()
            Dim printDialog As New PrintDialog() With {
                .Document = doc,
                .AllowPrintToFile = True,
                .AllowSelection = False,
                .AllowSomePages = False,
                .AllowCurrentPage = False,
                .ShowHelp = True,
                .ShowNetwork = True
            }
            _logger.Debug("Print dialog configured", "ShowPrinterSelectionDialog")

            If printDialog.ShowDialog() = DialogResult.OK Then
                _logger.Info($"Printer selected: {doc.PrinterSettings.PrinterName}", "ShowPrinterSelectionDialog")
                Return printDialog.Document
            End If

            _logger.Info("Printer selection cancelled by user", "ShowPrinterSelectionDialog")
            Return Nothing
        Catch ex As Exception
            _logger.Error($"Error in printer selection dialog: {ex.Message}", ex.StackTrace, "ShowPrinterSelectionDialog")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Prints a probe collection (missing, PC-DMIS, or HexMF (EB) probes)
    ''' </summary>
    ''' <param name="collectionType">Type of collection to print</param>
    ''' <param name="collectionToPrint">The CollectionProbes object containing probes to print</param>
    ''' <param name="pcdPart">Optional PartProgram for measurement routine info (only for missing probes)</param>
    ''' <param name="appName">Application name for message boxes</param>
    Public Sub PrintProbeCollection(collectionType As PrintCollectionType, collectionToPrint As CollectionProbes, pcdPart As PCDLRN.PartProgram, appName As String)
        ' Order matters: the empty check runs before the printer dialog, so the user is not asked
        ' for a printer when there is nothing to print.
        Try
            ' Validate collection
            If collectionToPrint Is Nothing OrElse collectionToPrint.Count = 0 Then
                _logger.Warning($"Empty collection for printing: {collectionType}", "PrintProbeCollection")
                ' The enum name is lowercased as is, so MissingProbes shows as "missingprobes" in
                ' the message.
                MessageBox.Show($"There are no {collectionType.ToString().ToLower()} available for printing.", appName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            _logger.Info($"Print operation started for {collectionType}: {collectionToPrint.Count} probes", "PrintProbeCollection")

            ' Determine print title based on collection type
            Dim printTitle = GetCollectionTitle(collectionType)
            _logger.Debug($"Print title: {printTitle}", "PrintProbeCollection")

            Dim printDoc = ShowPrinterSelectionDialog()
            If printDoc Is Nothing Then
                _logger.Info("Print operation cancelled by user (printer selection)", "PrintProbeCollection")
                Return
            End If

            ' One set of fonts is captured by the page handler and shared by every page of every
            ' render pass; they are disposed when the preview closes.
            Dim headerFont As New Font("Arial", 12, FontStyle.Bold)
            Dim dataFont As New Font("Arial", 10)
            Dim titleFont As New Font("Arial", 14, FontStyle.Bold)
            _logger.Debug("Print fonts created", "PrintProbeCollection")

            ' The preview renders the document once, and printing from the preview renders it
            ' again, with BeginPrint raised before each pass. Without this reset the second pass
            ' would start after the last row and print only headers.
            AddHandler printDoc.BeginPrint, Sub(sender, e) _nextRowIndex = 0
            ' The lambda captures the collection, title, fonts and part, so each page is drawn
            ' from the same data.
            AddHandler printDoc.PrintPage, Sub(sender, e) PrintPageContent(e, collectionToPrint, printTitle, headerFont, dataFont, titleFont, pcdPart)

            Dim previewDialog As New PrintPreviewDialog() With {.Document = printDoc}
            _logger.Info($"Displaying print preview for: {printTitle} ({collectionToPrint.Count} probes)", "PrintProbeCollection")
            ' Modal: rendering and any print started from the preview finish before this method
            ' returns.
            previewDialog.ShowDialog()
            previewDialog.Dispose()
            headerFont.Dispose()
            dataFont.Dispose()
            titleFont.Dispose()
            _logger.Info("Print preview dialog closed", "PrintProbeCollection")

        Catch ex As OutOfMemoryException
            _logger.Error($"Out of memory error during printing: {ex.Message}", ex.StackTrace, "PrintProbeCollection")
            MessageBox.Show($"Out of memory during printing: {ex.Message}", appName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As InvalidOperationException
            ' Specific exception types are caught before Exception so their own log text is used.
            _logger.Error($"Invalid operation during printing: {ex.Message}", ex.StackTrace, "PrintProbeCollection")
            MessageBox.Show($"Printing error: {ex.Message}", appName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            _logger.Error($"Error during printing: {ex.GetType().Name} - {ex.Message}", ex.StackTrace, "PrintProbeCollection")
            MessageBox.Show($"Printing error: {ex.Message}", appName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the title for a collection type
    ''' </summary>
    Private Function GetCollectionTitle(collectionType As PrintCollectionType) As String
        ' Any value outside the three members falls back to a generic heading.
        Select Case collectionType
            Case PrintCollectionType.MissingProbes
                Return "Missing probes and tips for measurement routine"
            Case PrintCollectionType.PcdProbes
                Return "PC-DMIS probes and tips"
            Case PrintCollectionType.EbProbes
                Return "HexMF (EB) probes and tips"
            Case Else
                Return "Probe collection"
        End Select
    End Function

    ''' <summary>
    ''' Renders the print page with probe collection information, title, table headers, and probe rows
    ''' </summary>
    Private Sub PrintPageContent(e As PrintPageEventArgs, collectionToPrint As CollectionProbes, titleText As String, headerFont As Font, dataFont As Font, titleFont As Font, pcdPart As PCDLRN.PartProgram)
        Try
            ' Coordinates are in the default printer units (hundredths of an inch) measured from
            ' the sheet edge, so margins set in the dialog are ignored.
            Dim yPos As Single = 40
            Dim xPos As Single = 60
            Dim lineSpacing As Single = 20

            ' Report page properties for debugging
            Dim pageWidth = e.PageBounds.Width
            Dim pageHeight = e.PageBounds.Height
            ' Keeps a 60-unit border on both sides, for example a page width of 850 gives 730.
            Dim printableWidth As Single = pageWidth - xPos * 2
            _logger.Debug($"Rendering print page: Width={pageWidth}, Height={pageHeight}, ProbeCount={collectionToPrint.Count}", "PrintPageContent")

            ' Draw collection title
            e.Graphics.DrawString(titleText, titleFont, Brushes.Black, xPos, yPos)
            ' The title takes two line steps, so the next item starts at y = 80.
            yPos += lineSpacing * 2
            _logger.Debug($"Print title drawn at y={yPos}", "PrintPageContent")

            ' Draw measurement routine path and name (only if part is provided - for missing probes)
            If pcdPart IsNot Nothing Then
                ' Draw path with word wrapping (large step to ensure no line overlap)
                Dim pathRect As New RectangleF(xPos, yPos, printableWidth, lineSpacing * 3)
                e.Graphics.DrawString(pcdPart.Path, dataFont, Brushes.Black, pathRect, StringFormat.GenericDefault)
                Dim pathSize = e.Graphics.MeasureString(pcdPart.Path, dataFont, CInt(printableWidth))
                yPos += pathSize.Height + lineSpacing
                _logger.Debug($"Measurement routine path drawn with wrapping: {pcdPart.Path}", "PrintPageContent")

                ' Draw measurement routine name after path (with more space)
                e.Graphics.DrawString(pcdPart.Name, dataFont, Brushes.Black, xPos, yPos)
                yPos += lineSpacing * 2
                _logger.Debug($"Measurement routine name drawn: {pcdPart.Name}", "PrintPageContent")
            End If

            ' Draw print date
            e.Graphics.DrawString($"Date: {DateTime.Now:dd.MM.yyyy HH:mm}", dataFont, Brushes.Black, xPos, yPos)
            ' Moves 30 units down, half a line more than a data row, to separate the date from the
            ' headers.
            yPos += lineSpacing * 1.5
            _logger.Debug("Print date drawn", "PrintPageContent")

            ' Draw table headers
            e.Graphics.DrawString("Probe_ID", headerFont, Brushes.Black, xPos, yPos)
            e.Graphics.DrawString("Tip_ID", headerFont, Brushes.Black, xPos + 150, yPos)
            e.Graphics.DrawString("Tip_Number", headerFont, Brushes.Black, xPos + 250, yPos)
            e.Graphics.DrawString("A", headerFont, Brushes.Black, xPos + 400, yPos)
            e.Graphics.DrawString("B", headerFont, Brushes.Black, xPos + 450, yPos)
            e.Graphics.DrawString("C", headerFont, Brushes.Black, xPos + 500, yPos)
            e.Graphics.DrawString("Tip_Diameter", headerFont, Brushes.Black, xPos + 550, yPos)
            yPos += lineSpacing + 5
            _logger.Debug("Print column headers drawn", "PrintPageContent")

            ' Draw line under headers
            e.Graphics.DrawLine(Pens.Black, xPos, yPos, e.PageBounds.Width - xPos, yPos)
            yPos += lineSpacing

            ' Print probes from collection, continuing where the previous page stopped
            Dim rowCount = 0
            Dim rowIndex = 0
            For Each Probe In collectionToPrint
                ' Rows already drawn on earlier pages are skipped, because every page walks the
                ' collection from the start.
                If rowIndex < _nextRowIndex Then
                    rowIndex += 1
                    Continue For
                End If

                ' A row must end above the footer's line, 60 units above the bottom. The row that
                ' does not fit is left at _nextRowIndex and drawn first on the next page.
                If yPos + lineSpacing > e.PageBounds.Height - 60 Then
                    e.HasMorePages = True
                    _logger.Debug($"Additional print page required ({rowCount} rows on this page)", "PrintPageContent")
                    Exit For
                End If

                ' A failure in one row is logged and does not stop the rest of the page.
                Try
                    e.Graphics.DrawString(Probe.Probe_ID, dataFont, Brushes.Black, xPos, yPos)
                    e.Graphics.DrawString(Probe.Tip_ID, dataFont, Brushes.Black, xPos + 150, yPos)
                    e.Graphics.DrawString(Probe.Tip_Number.ToString(), dataFont, Brushes.Black, xPos + 300, yPos)
                    e.Graphics.DrawString(Probe.A.ToString(), dataFont, Brushes.Black, xPos + 400, yPos)
                    e.Graphics.DrawString(Probe.B.ToString(), dataFont, Brushes.Black, xPos + 450, yPos)
                    e.Graphics.DrawString(Probe.C.ToString(), dataFont, Brushes.Black, xPos + 500, yPos)
                    e.Graphics.DrawString(Probe.Tip_Diameter.ToString(), dataFont, Brushes.Black, xPos + 600, yPos)
                    yPos += lineSpacing
                    rowCount += 1
                Catch rowEx As Exception
                    _logger.Error($"Error drawing probe row {Probe.Probe_ID}/{Probe.Tip_ID}: {rowEx.Message}", rowEx.StackTrace, "PrintPageContent")
                End Try

                ' The index moves forward even when a row failed to draw, so a bad row is skipped
                ' instead of retried on every page.
                rowIndex += 1
                _nextRowIndex = rowIndex
            Next

            ' Draw footer with total count
            e.Graphics.DrawString($"In total: {collectionToPrint.Count} Probes", dataFont, Brushes.Black, xPos, e.PageBounds.Height - 60)
            _logger.Info($"Print page rendered successfully: {rowCount} probes drawn", "PrintPageContent")

        Catch nullEx As ArgumentNullException
            _logger.Error($"ArgumentNullException in PrintPageContent: {nullEx.Message}", nullEx.StackTrace, "PrintPageContent")
        Catch argEx As ArgumentException
            _logger.Error($"ArgumentException in PrintPageContent: {argEx.Message}", argEx.StackTrace, "PrintPageContent")
        Catch ex As Exception
            _logger.Error($"Error rendering print page: {ex.GetType().Name} - {ex.Message}", ex.StackTrace, "PrintPageContent")
        End Try
    End Sub

End Class
