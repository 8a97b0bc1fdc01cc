Option Strict On
Option Infer Off
Option Explicit On

''' <summary>
''' Service responsible for probe processing and data extraction.
''' 
''' Functionalities:
''' - Validation and processing of probes from ActiveTipCommand
''' - Parsing of TipID (Fixed and Wrist probes)
''' - Extraction and mapping of probe data
''' - Comparison between collections (missing probes detection)
''' 
''' Pattern: Service Layer with dependency injection (SimpleLogger)
''' </summary>
Public Class ProbeProcessor

    '''---------------------------------------------------------------------------------------
    ''' <summary>
    '''     Logger instance used to record information, warnings, and errors.
    ''' </summary>
    ''' 
    ''' <value>SimpleLogger instance.</value>
    '''---------------------------------------------------------------------------------------
    Private ReadOnly _logger As SimpleLogger

    '''---------------------------------------------------------------------------------------
    ''' <summary>
    '''     Initializes a new instance of the <see cref="ProbeProcessor"/> class.
    ''' </summary>
    ''' 
    ''' <param name="logger">Logger instance for logging.</param>
    '''---------------------------------------------------------------------------------------
    Public Sub New(logger As SimpleLogger)
        _logger = logger
    End Sub

    '''=======================================================================================
    ''' <summary>
    '''     Processes an ActiveTipCommand and extracts probe data to add to the collection.
    ''' </summary>
    ''' 
    ''' <param name="cmd">The command containing probe information.</param>
    ''' <param name="lastProbeId">The ID of the probe to be processed.</param>
    ''' <param name="probesCollection">The collection where new probes will be added.</param>
    ''' 
    ''' <remarks>
    ''' Workflow:
    '''   1. Validates input parameters (LastProbeId, Command, ActiveTipCommand)
    '''   2. Checks if probe already exists in collection
    '''   3. Extracts probe data via ClassProbe mapping
    '''   4. Adds probe to collection if extraction is successful
    ''' 
    ''' Errors: Logged via _logger.Error with stack trace.
    '''
    ''' Example:
    ''' ProcessActiveTipCommand(myCommand, "123", probesCollection)
    ''' </remarks>
    '''=======================================================================================
    Public Sub ProcessActiveTipCommand(cmd As PCDLRN.Command, lastProbeId As String,
                                       probesCollection As CollectionProbes)
        ' Exceptions are logged and swallowed here, so the caller is not told whether a probe
        ' was added.
        Try
            ' Validation of inputs
            If Not ValidateInputs(lastProbeId, cmd, "ProcessActiveTipCommand") Then Return

            ' Check if probe already exists
            If ProbeExists(probesCollection, lastProbeId, cmd.ActiveTipCommand.TipID) Then
                ' An existing Probe_ID/TipID pair is kept as it is, and the newer command is
                ' not extracted.
                _logger.Debug($"Probe already exists: {lastProbeId} - {cmd.ActiveTipCommand.TipID}",
                            "ProcessActiveTipCommand")
                Return
            End If

            ' Extract tip ID
            Dim tipId As String = cmd.ActiveTipCommand.TipID
            _logger.Debug($"Processing tip: ProbeID={lastProbeId}, TipID={tipId}", "ProcessActiveTipCommand")

            ' Extract and add probe data
            Dim probe As ClassProbe = ExtractTipData(cmd, lastProbeId, tipId)

            ' ExtractTipData returns Nothing on invalid IDs or after an exception it has
            ' already logged. The collection is then left unchanged.
            If probe IsNot Nothing Then
                probesCollection.Add(probe)
                _logger.Info($"Tip successfully added to collection: {lastProbeId}/{tipId}", "ProcessActiveTipCommand")
            Else
                _logger.Warning($"Tip data extraction returned NULL: {lastProbeId}/{tipId}",
                              "ProcessActiveTipCommand")
            End If
        Catch ex As Exception
            ' The null-conditional reads keep this log call from throwing again when cmd or
            ' ActiveTipCommand is Nothing.
            _logger.Error($"Error processing tip {cmd?.ActiveTipCommand?.TipID}: {ex.Message}",
                        ex.StackTrace, "ProcessActiveTipCommand")
        End Try
    End Sub

    '''=======================================================================================
    ''' <summary>
    '''     Maps raw probe tip data into a ClassProbe object.
    ''' </summary>
    ''' 
    ''' <param name="cmd">The command containing probe data (radius, tip info).</param>
    ''' <param name="probeId">The probe ID.</param>
    ''' <param name="tipId">The tip ID (parsed format).</param>
    ''' 
    ''' <returns>A ClassProbe object with parsed data, or Nothing on error.</returns>
    ''' 
    ''' <remarks>
    ''' Parsing Logic:
    '''   - Detects probe type (Fixed if TipID contains "TIP", Wrist otherwise)
    '''   - Fixed probe: ["TIP", number], A/B/C always zero
    '''   - Wrist probe: ["number", A, B, C]
    ''' 
    ''' Handled Errors:
    '''   - Invalid inputs or parsing failure → Returns Nothing + Error log
    ''' 
    ''' Mapped Fields:
    ''' - Probe_ID, Tip_ID, Tip_Diameter (from radius *2, pcdTip if available)
    ''' - Tip_Number (Integer), A/B/C (Double, zero for Fixed probes)
    ''' </remarks>
    '''=======================================================================================
    Public Function ExtractTipData(cmd As PCDLRN.Command, probeId As String, tipId As String) _
                                  As ClassProbe
        Try
            ' Validation of inputs
            If Not ValidateInputs(probeId, tipId, "ExtractTipData") Then Return Nothing

            _logger.Debug($"Extracting tip data for: ProbeID={probeId}, TipID={tipId}", "ExtractTipData")

            ' Determine probe type (fixed vs wrist)
            Dim isFixedProbe As Boolean = tipId.Contains("TIP")
            ' Contains is case-sensitive, so only an uppercase "TIP" anywhere in the ID
            ' selects fixed parsing. Every other ID, including "tip4", is parsed as wrist.
            _logger.Debug($"Probe type: {If(isFixedProbe, "Fixed", "Wrist")}", "ExtractTipData")

            ' Parse tip ID
            Dim tipComponents As String() = ParseTipId(tipId, isFixedProbe)

            ' A parse failure is only logged. The probe is still built, and every component
            ' that is missing or fails to convert becomes 0.
            If tipComponents Is Nothing OrElse tipComponents.Length = 0 Then
                _logger.Warning($"Failed to parse tip components: {tipId}", "ExtractTipData")
            End If

            ' Create probe with data mapping
            Dim probe As New ClassProbe With {
                .Probe_ID = probeId,
                .Tip_ID = tipId,
                .Tip_Diameter = GetTipDiameter(cmd),
                .Tip_Number = ExtractComponentAsInteger(tipComponents, If(isFixedProbe, 1, 0)),
                .A = ExtractComponentAsDouble(tipComponents, 1, isFixedProbe),
                .B = ExtractComponentAsDouble(tipComponents, 2, isFixedProbe),
                .C = ExtractComponentAsDouble(tipComponents, 3, isFixedProbe)
            }

            _logger.Info($"Tip data extracted: {probeId}/{tipId} (Type={If(isFixedProbe, "Fixed", "Wrist")}, " &
                       $"Diameter={probe.Tip_Diameter}, Number={probe.Tip_Number})", "ExtractTipData")

            Return probe

        Catch ex As Exception
            ' Returning Nothing makes ProcessActiveTipCommand skip the add and log a warning.
            LogException(ex, "ExtractTipData")
            Return Nothing
        End Try
    End Function

    '''=======================================================================================
    ''' <summary>
    '''     Parses a TipID according to probe type (Fixed or Wrist).
    ''' </summary>
    ''' 
    ''' <param name="tipId">The tip ID to parse (e.g., "TIP4", "T1A0B0").</param>
    ''' <param name="isFixedProbe">Probe type: True = Fixed, False = Wrist.</param>
    ''' 
    ''' <returns>Array of parsed components, or empty array on error.</returns>
    ''' 
    ''' <remarks>
    ''' Supported Formats:
    '''   - Fixed: "TIP4", "TIP10"
    '''   - Wrist: "T1A0B0", "T2A-90B180"
    ''' 
    ''' Parsing:
    '''   - Fixed → ["TIP", number]
    '''   - Wrist → [number, A, B, C]
    ''' 
    ''' Handled Errors:
    '''   - Invalid format or insufficient components → Empty array + Warning/Error log
    ''' </remarks>
    '''=======================================================================================
    Public Function ParseTipId(tipId As String, isFixedProbe As Boolean) As String()
        Try
            ' Whitespace-only IDs return an empty array without reaching either parser.
            If String.IsNullOrWhiteSpace(tipId) Then
                _logger.Warning("ParseTipId: tipId is NULL or empty", "ParseTipId")
                Return New String() {}
            End If

            ' DELEGATION (single responsibility)
            Return If(isFixedProbe,
                     ParseFixedProbe(tipId),
                     ParseWristProbe(tipId))

        Catch ex As Exception
            ' Exceptions from either parser also end here and give an empty array.
            LogException(ex, "ParseTipId", $"Error parsing tip ID '{tipId}'")
            Return New String() {}
        End Try
    End Function

    '''=======================================================================================
    ''' <summary>
    '''     Compares probe collections and returns the probes present in PC-DMIS but missing from EB.
    ''' </summary>
    ''' 
    ''' <param name="pcdProbesCollection">Representative PC-DMIS collection.</param>
    ''' <param name="ebProbesCollection">Representative EB collection.</param>
    ''' 
    ''' <returns>
    '''     Collection of probes present in PC-DMIS but missing from EB.
    ''' </returns>
    ''' 
    ''' <remarks>
    ''' Comparison Logic:
    '''   1. Returns empty collection if PC-DMIS is empty
    '''   2. Returns ALL PC-DMIS probes if EB is empty/null
    '''   3. Otherwise: filters PC-DMIS probes not present in EB
    ''' 
    ''' Handled Errors:
    '''   - NULL or empty PC-DMIS collection → Empty collection + Warning log
    '''   - Unexpected errors → Empty collection + Error log
    ''' 
    ''' Performance Notes:
    '''   - Uses HashSet for optimized lookup O(1)
    '''   - Filtering uses LINQ Where with deferred execution
    ''' </remarks>
    '''=======================================================================================
    Public Function GetMissingProbes(pcdProbesCollection As CollectionProbes, ebProbesCollection As CollectionProbes) _
                                                                                           As CollectionProbes
        Try
            _logger.Info("Probe comparison started", "GetMissingProbes")

            ' VALIDATION 1: Check PC-DMIS collection
            If Not ValidateCollection(pcdProbesCollection, "PC-DMIS") Then
                ' An empty or null PC-DMIS collection gives a new empty collection, as any
                ' error below does, never Nothing.
                Return New CollectionProbes()
            End If

            ' VALIDATION 2: If EB collection is empty, return all PC-DMIS probes
            If ebProbesCollection Is Nothing OrElse ebProbesCollection.Count = 0 Then
                _logger.Info($"EB probes collection is empty or NULL - all {pcdProbesCollection.Count} " &
                           "PC-DMIS probes returned as missing", "GetMissingProbes")
                ' A null EB collection is treated like an empty one. A new collection built
                ' from all PC-DMIS probes is returned.
                Return New CollectionProbes(pcdProbesCollection)
            End If

            _logger.Debug($"EB collection contains {ebProbesCollection.Count} probes", "GetMissingProbes")

            ' STEP 1: Create lookup set from EB (optimized: HashSet + OrdinalIgnoreCase)
            Dim ebProbeIds As HashSet(Of String) = CreateProbeIdHashSet(ebProbesCollection)

            ' STEP 2: Filter PC-DMIS probes not present in EB
            _logger.Debug("Filtering PC-DMIS probes for missing probes...", "GetMissingProbes")

            ' Probes match on the "ProbeID.TipID" key alone, ignoring case. Diameter, tip
            ' number and angles play no part, so "P1"/"T1A0B0" counts as present when EB holds
            ' "p1"/"t1a0b0". Duplicate PC-DMIS entries are each returned. ToList runs the
            ' filter here, once.
            Dim missingProbes As New CollectionProbes(
                pcdProbesCollection.Where(Function(x) Not ebProbeIds.Contains(CreateProbeIdentifier(x))).ToList()
            )

            ' STEP 3: Calculate percentage and log
            Dim percentage As Double = If(pcdProbesCollection.Count > 0,
                                        Math.Round(missingProbes.Count / pcdProbesCollection.Count * 100, 2),
                                        0)

            ' The percentage is rounded to two places: 3 missing of 8 gives 37.5, and 1 of 3
            ' gives 33.33. Its zero guard never applies here, because an empty PC-DMIS
            ' collection returned earlier.
            _logger.Info($"Comparison completed: {missingProbes.Count}/{pcdProbesCollection.Count} " &
                       $"missing probes found ({percentage}%)", "GetMissingProbes")

            Return missingProbes

        Catch ex As Exception
            ' Callers get an empty collection here, the same as when nothing is missing. Only
            ' the log tells the two apart.
            LogException(ex, "GetMissingProbes", "Error comparing probes")
            Return New CollectionProbes()
        End Try
    End Function

#Region "Private Helpers"

    ''' <summary>Validates probe ID and tip ID parameters.</summary>
    Private Function ValidateInputs(probeId As String, tipId As String, methodName As String) _
                                   As Boolean
        ' Whitespace-only IDs count as invalid, as Nothing and "" do.
        If String.IsNullOrWhiteSpace(probeId) OrElse
           String.IsNullOrWhiteSpace(tipId) Then
            _logger.Warning($"Invalid ProbeId or TipId - ProbeId={probeId}, TipId={tipId}", methodName)
            Return False
        End If
        Return True
    End Function

    ''' <summary>Validates probe ID and Command.ActiveTipCommand.</summary>
    Private Function ValidateInputs(probeId As String, cmd As PCDLRN.Command, methodName As String) _
                                   As Boolean
        If String.IsNullOrWhiteSpace(probeId) Then
            _logger.Warning("ValidateInputs called with NULL or empty ProbeId", methodName)
            Return False
        End If

        ' This check lets the caller read cmd.ActiveTipCommand.TipID without a null test.
        If cmd Is Nothing OrElse cmd.ActiveTipCommand Is Nothing Then
            _logger.Error("Command or ActiveTipCommand is NULL", Nothing, methodName)
            Return False
        End If

        Return True
    End Function

    ''' <summary>Checks if a probe already exists in collection.</summary>
    Private Function ProbeExists(collection As CollectionProbes, probeId As String, tipId As String) _
                                As Boolean
        ' Both IDs are compared with case-sensitive ordinal Equals, unlike GetMissingProbes,
        ' which ignores case. The whole collection is scanned on every call. A Nothing
        ' collection, or a stored Probe_ID or Tip_ID that is Nothing, throws here;
        ' ProcessActiveTipCommand catches that.
        Return collection.Any(Function(p) p.Probe_ID.Equals(probeId) AndAlso p.Tip_ID.Equals(tipId))
    End Function

    ''' <summary>Validates a collection and logs results.</summary>
    Private Function ValidateCollection(collection As CollectionProbes, collectionName As String) _
                                       As Boolean
        If collection Is Nothing OrElse collection.Count = 0 Then
            _logger.Warning($"{collectionName} probes collection is empty or NULL", "ValidateCollection")
            Return False
        End If

        _logger.Debug($"{collectionName} collection contains {collection.Count} probes", "ValidateCollection")
        Return True
    End Function

    ''' <summary>Extracts tip diameter (PcdTip first, then fallback Command.Radius * 2).</summary>
    Private Function GetTipDiameter(cmd As PCDLRN.Command) As Double
        ' When PcdTip is set, its diam is used for every probe whatever the command holds. The
        ' command radius is only the fallback.
        If PcdTip IsNot Nothing Then
            Return PcdTip.diam
        End If

        If cmd?.ActiveTipCommand IsNot Nothing Then
            ' The radius is doubled to give the diameter, so radius 1.5 gives 3.0.
            Return cmd.ActiveTipCommand.Radius * 2
        End If

        ' 0 means neither source was available.
        Return 0
    End Function

    ''' <summary>Safe extraction of integer component from array.</summary>
    Private Function ExtractComponentAsInteger(components As String(), index As Integer) _
                                              As Integer
        Try
            ' Any out-of-range index or failed conversion yields 0, so a real tip number 0
            ' cannot be told apart from a failure.
            If components Is Nothing OrElse index >= components.Length Then Return 0
            Return CInt(components(index))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>Safe extraction of double component (returns 0 if Fixed Probe).</summary>
    Private Function ExtractComponentAsDouble(components As String(), index As Integer, isFixedProbe As Boolean) _
                                             As Double
        Try
            ' Fixed probes always get 0 for A, B and C, whatever the components hold.
            If isFixedProbe OrElse components Is Nothing OrElse index >= components.Length Then
                Return 0
            End If
            ' Tip IDs write angles with a decimal point, so they are read with the invariant
            ' culture whatever the regional settings.
            Return Double.Parse(components(index), Globalization.CultureInfo.InvariantCulture)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>Parses a Fixed Probe TIP format (e.g., "TIP4" → ["TIP", "4"]).</summary>
    Private Function ParseFixedProbe(tipId As String) As String()
        ' ExtractTipData only routes IDs containing "TIP" here, so those are never shorter
        ' than three characters. This branch is reached only through a direct ParseTipId call.
        If tipId.Length < 3 Then
            _logger.Warning($"ParseTipId: Fixed probe format invalid - Length={tipId.Length}, Expected>=3: {tipId}",
                            "ParseFixedProbe")
            Return New String() {tipId}
        End If

        ' Substring(3) drops the first three characters on the assumption that the ID starts
        ' with "TIP". "TIP10" gives ["TIP", "10"], and "TIP" alone gives ["TIP", ""].
        Dim result As String() = {"TIP", tipId.Substring(3)}
        _logger.Debug($"Fixed probe parsed: {tipId} → [{String.Join(", ", result)}]",
                     "ParseFixedProbe")
        Return result
    End Function

    ''' <summary>Parses a Wrist Probe TIP format (split by T/A/B/C).</summary>
    Private Function ParseWristProbe(tipId As String) As String()
        Dim delimiters As Char() = {"T"c, "A"c, "B"c, "C"c}
        ' Splitting drops empty pieces, so "T2A-90B180" gives ["2", "-90", "180"]. That is tip
        ' number 2, A -90, B 180, and C 0 because index 3 is absent. Values are mapped by
        ' position, not by letter, so the ID must keep the T, A, B, C order.
        Dim result As String() = tipId.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)

        ' Fewer than two components is only warned about. The array is still returned, and its
        ' missing entries later read as 0.
        If result.Length < 2 Then
            _logger.Warning($"ParseTipId: Wrist format invalid - Expected >=2 components, got {result.Length}: {tipId}",
                           "ParseWristProbe")
        End If

        _logger.Debug($"Wrist parsed: {tipId} → [{String.Join(", ", result)}]", "ParseWristProbe")
        Return result
    End Function

    ''' <summary>Creates optimized HashSet from collection for probe lookup.</summary>
    Private Function CreateProbeIdHashSet(collection As CollectionProbes) As HashSet(Of String)
        _logger.Debug("Creating HashSet of probe identifiers...", "CreateProbeIdHashSet")

        ' Keys compare with OrdinalIgnoreCase, so "P1.T1A0B0" and "p1.t1a0b0" are one entry.
        Dim hashSet As New HashSet(Of String)(
            collection.Select(Function(x) CreateProbeIdentifier(x)).Distinct(StringComparer.OrdinalIgnoreCase),
            StringComparer.OrdinalIgnoreCase
        )

        _logger.Debug($"HashSet created with {hashSet.Count} unique probe identifiers",
                     "CreateProbeIdHashSet")
        Return hashSet
    End Function

    ''' <summary>Creates unique identifier for probe (ProbeID.TipID).</summary>
    Private Function CreateProbeIdentifier(probe As ClassProbe) As String
        ' The IDs are joined by a dot, so "P1" and "T1A0B0" give "P1.T1A0B0". A Nothing part
        ' becomes an empty string.
        Return $"{probe.Probe_ID}.{probe.Tip_ID}"
    End Function

    ''' <summary>Centralized exception logging.</summary>
    Private Sub LogException(ex As Exception, methodName As String, Optional customMessage As String = Nothing)
        ' An empty custom message falls back to "Error in <method>".
        Dim logMessage As String = If(String.IsNullOrEmpty(customMessage),
                                     $"Error in {methodName}",
                                     customMessage)
        _logger.Error($"{logMessage}: {ex.Message}", ex.StackTrace, methodName)
    End Sub

#End Region

End Class
