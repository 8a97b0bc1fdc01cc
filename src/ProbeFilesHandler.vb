Imports System.IO
Imports CsDmisBackend
Imports Newtonsoft.Json

'==============================================================================
' PROBE FILES HANDLER - JSON SERIALIZATION/DESERIALIZATION
'==============================================================================
Public Class ProbeFilesHandler
    Private _logger As SimpleLogger

    Public Sub New(logger As SimpleLogger)
        _logger = logger
    End Sub

    ''' <summary>
    ''' Exports a collection of probes to a JSON file
    ''' </summary>
    ''' <param name="probesCollection">CollectionProbes to export</param>
    ''' <param name="exportPath">Full path where the JSON file should be saved</param>
    ''' <returns>True if successful, false otherwise</returns>
    Public Function ProbeExportToJson(probesCollection As CollectionProbes, exportPath As String) As Boolean
        ' Every failure is logged and reported only as False, so callers do not see the exception.
        Try
            _logger.Info($"JSON export started: {exportPath}", "ProbeExportToJson")
            ' Writes the whole collection as one indented JSON document, meant to be read back
            ' with ReadFromJsonFile.
            Dim jsonString As String = JsonConvert.SerializeObject(probesCollection, Formatting.Indented)
            ' Creates the file, or replaces its content if it already exists.
            File.WriteAllText(exportPath, jsonString)
            _logger.Info($"JSON export successful: {probesCollection.Count} probes", "ProbeExportToJson")
            Return True
        Catch ex As UnauthorizedAccessException
            _logger.Error($"Access denied: {ex.Message}", ex.StackTrace, "ProbeExportToJson")
            Return False
        Catch ex As JsonException
            _logger.Error($"JSON error: {ex.Message}", ex.StackTrace, "ProbeExportToJson")
            Return False
        Catch ex As Exception
            _logger.Error($"Error exporting probes: {ex.Message}", ex.StackTrace, "ProbeExportToJson")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Generic function to read data of type T from JSON file
    ''' </summary>
    ''' <typeparam name="T">The type of data to read (e.g., CollectionProbes, CollectionConfig)</typeparam>
    ''' <param name="filePath">Full path to the JSON file</param>
    ''' <returns>Deserialized object of type T, or Nothing if error occurs</returns>
    Public Function ReadFromJsonFile(Of T)(filePath As String) As T
        ' Any failure returns Nothing, which is null for reference types and the default value for
        ' value types. Callers cannot tell a failure apart from a file whose JSON is null.
        Try
            _logger.Info($"JSON import started: {filePath}", "ReadFromJsonFile")
            Dim jsonString As String = File.ReadAllText(filePath)
            Dim result As T = JsonConvert.DeserializeObject(Of T)(jsonString)
            _logger.Info("JSON import successful", "ReadFromJsonFile")
            Return result
        Catch ex As UnauthorizedAccessException
            _logger.Error($"Access denied: {ex.Message}", ex.StackTrace, "ReadFromJsonFile")
            Return Nothing
        Catch ex As JsonException
            ' This is the Newtonsoft.Json exception base type, so it covers both malformed JSON
            ' and JSON that does not fit T.
            _logger.Error($"JSON error: {ex.Message}", ex.StackTrace, "ReadFromJsonFile")
            Return Nothing
        Catch ex As Exception
            _logger.Error($"Error reading JSON file: {ex.Message}", ex.StackTrace, "ReadFromJsonFile")
            Return Nothing
        End Try
    End Function

End Class
