' Stand-in for the HexMF client and server: the server's probe store is the JSON file named by the
' environment variable HEXMF_PROBES, a list of LORROTIX.Probe as Newtonsoft.Json writes it.
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json

Namespace CsHMFConnect

  Public Class HexMFConnector
    Private ReadOnly _store As String = Environment.GetEnvironmentVariable("HEXMF_PROBES")

    Public ReadOnly Property IsConnected As Boolean

    Public ReadOnly Property Probes As IReadOnlyList(Of LORROTIX.Probe)

    ''' <summary>Connects when the store exists; otherwise IsConnected stays False.</summary>
    Public Function ConnectAsync(cancellationToken As CancellationToken) As Task
      Return Task.Run(Sub() _IsConnected = Not String.IsNullOrEmpty(_store) AndAlso File.Exists(_store), cancellationToken)
    End Function

    Public Function LoadProbesAsync(cancellationToken As CancellationToken) As Task(Of IReadOnlyList(Of LORROTIX.Probe))
      Return Task.Run(Function()
                        If Not IsConnected Then Throw New InvalidOperationException("Not connected to HexMF.")
                        Dim json As String = File.ReadAllText(_store)
                        cancellationToken.ThrowIfCancellationRequested()
                        _Probes = JsonConvert.DeserializeObject(Of List(Of LORROTIX.Probe))(json)
                        Return Probes
                      End Function, cancellationToken)
    End Function

    Public Function DisposeAsync() As Task
      _IsConnected = False
      Return Task.CompletedTask
    End Function
  End Class

End Namespace
