' Writes objects to files as JSON with Newtonsoft.Json, reads them back, and exports a probe list.
' ProbeExportToJson checks the list and target name, then passes the list to WriteToJsonFile.
' WriteToJsonFile writes indented JSON and stores enums as their names. The write and export
' methods show errors in message boxes instead of throwing. ReadFromJsonFile lets errors reach its
' caller.
Imports Newtonsoft.Json
Imports System.IO

Module ModJSONFunctions

  Public Sub WriteToJsonFile(Of T As New)(FullFileName As String, objToWrite As T, Optional append As Boolean = False)
    Try
      ' A null or empty name returns without writing and without any message.
      If String.IsNullOrEmpty(FullFileName) Then
        Exit Sub
      End If
      ' With append True the JSON goes after the existing content; otherwise the file is
      ' overwritten.
      Using writer = New StreamWriter(FullFileName, append)
        writer.Write(JsonConvert.SerializeObject(objToWrite, Formatting.Indented, New Converters.StringEnumConverter()))

      End Using
    Catch ex As Exception
      MessageBox.Show(ex.Message, My.Application.Info.AssemblyName & " --- WriteJsonFile", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub


  Public Function ReadFromJsonFile(Of T)(FullFileName As String) As T
    ' Errors from reading the file or parsing the JSON are not caught here and reach the caller.
    Return JsonConvert.DeserializeObject(Of T)(File.ReadAllText(FullFileName))
  End Function


  Public Function ProbeExportToJson(PrbCollection As CollectionProbes, FullTargetFileName As String) As Boolean

    Try
      ' Validierung der Eingabeparameter
      If PrbCollection Is Nothing OrElse PrbCollection.Count = 0 Then
        MessageBox.Show("There are no probes for exporting.", My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return False
      End If

      ' Whitespace-only names are rejected here, while WriteToJsonFile itself only rejects null or
      ' empty names.
      If String.IsNullOrWhiteSpace(FullTargetFileName) Then
        MessageBox.Show("Target FileName is not defined.", My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return False
      End If
      WriteToJsonFile(FullTargetFileName, PrbCollection)
      Return True

    Catch ex As UnauthorizedAccessException
      MessageBox.Show($"Access denied: {ex.Message}", My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False

    Catch ex As JsonException
      MessageBox.Show($"JSON-Error: {ex.Message}", My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False

    Catch ex As Exception
      MessageBox.Show($"Error during export: {ex.Message}", My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False

    End Try
  End Function

End Module
