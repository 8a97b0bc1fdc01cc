' Stand-in for PC-DMIS: the open routine read from a plain-text file, one command a line:
'   LOADPROBE/<probe>                                        a load-probe command
'   TIP/<tip id>, SHANKIJK=<i>, <j>, <k>, RADIUS=<r>         an active-tip command
'   anything else                                            a command that is neither
Imports System.Globalization

Namespace PCDLRN

  Public Class PartProgram
    Private Shared ReadOnly Gate As New Object()
    Private Shared _active As PartProgram
    Private Shared _file As String
    Private Shared _writeTime As DateTime

    Public ReadOnly Property Name As String
    Public ReadOnly Property Path As String
    Public ReadOnly Property Commands As New Commands()

    Private Sub New(file As String)
      Name = IO.Path.GetFileNameWithoutExtension(file)
      Path = IO.Path.GetDirectoryName(IO.Path.GetFullPath(file)) & IO.Path.DirectorySeparatorChar
      For Each line As String In IO.File.ReadAllLines(file)
        Commands.List.Add(New Command(line.Trim()))
      Next
    End Sub

    ''' <summary>
    ''' The one open routine of this process: Nothing while the file does not exist, read again
    ''' only when the file is written, so edits made through the objects stay until then.
    ''' </summary>
    Friend Shared Function Active() As PartProgram
      Dim file As String = Environment.GetEnvironmentVariable("PCDLRN_PARTPROGRAM")
      SyncLock Gate
        If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then
          _active = Nothing
        ElseIf _active Is Nothing OrElse file <> _file OrElse IO.File.GetLastWriteTimeUtc(file) <> _writeTime Then
          _file = file
          _writeTime = IO.File.GetLastWriteTimeUtc(file)
          _active = New PartProgram(file)
        End If
        Return _active
      End SyncLock
    End Function

    ''' <summary>Each probe the routine loads, with the tips activated after it.</summary>
    Public ReadOnly Property Probes As Probes
      Get
        Dim result As New Probes()
        Dim current As Probe = Nothing
        For Each cmd As Command In Commands.List
          If cmd.IsLoadProbe Then
            Dim name As String = cmd.LoadProbeCommand.FileName
            If Not result.ByName.TryGetValue(name, current) Then
              current = New Probe()
              result.ByName.Add(name, current)
            End If
          ElseIf cmd.IsActiveTip AndAlso current IsNot Nothing Then
            current.Tips.ById(cmd.ActiveTipCommand.TipID) = New Tip With {.diam = cmd.ActiveTipCommand.Radius * 2}
          End If
        Next
        Return result
      End Get
    End Property
  End Class

  Public Class Commands
    Friend ReadOnly List As New List(Of Command)

    Public ReadOnly Property Count As Integer
      Get
        Return List.Count
      End Get
    End Property

    ''' <summary>Counted from 1, as in PC-DMIS.</summary>
    Public Function Item(index As Integer) As Command
      Return List(index - 1)
    End Function

    ''' <summary>Nothing here inserts commands, so only whether the command is in the routine is told.</summary>
    Public Function InsertionPointAfter(cmd As Command) As Boolean
      Return List.Contains(cmd)
    End Function
  End Class

  Public Class Command
    Public ReadOnly Property LoadProbeCommand As LoadProbeCommand
    Public ReadOnly Property ActiveTipCommand As ActiveTipCommand

    Friend Sub New(line As String)
      If line.StartsWith("LOADPROBE/", StringComparison.OrdinalIgnoreCase) Then
        LoadProbeCommand = New LoadProbeCommand With {.FileName = line.Substring(10).Trim()}
      ElseIf line.StartsWith("TIP/", StringComparison.OrdinalIgnoreCase) Then
        ActiveTipCommand = New ActiveTipCommand(line.Substring(4))
      End If
    End Sub

    Public ReadOnly Property IsLoadProbe As Boolean
      Get
        Return LoadProbeCommand IsNot Nothing
      End Get
    End Property

    Public ReadOnly Property IsActiveTip As Boolean
      Get
        Return ActiveTipCommand IsNot Nothing
      End Get
    End Property
  End Class

  Public Class LoadProbeCommand
    Public Property FileName As String
  End Class

  Public Class ActiveTipCommand
    Private ReadOnly _shank(2) As Double

    Public ReadOnly Property TipID As String
    Public ReadOnly Property Radius As Double

    ''' <summary>Reads "&lt;tip id&gt;, SHANKIJK=&lt;i&gt;, &lt;j&gt;, &lt;k&gt;, RADIUS=&lt;r&gt;".</summary>
    Friend Sub New(text As String)
      Dim parts As String() = text.Split(","c)
      TipID = parts(0).Trim()
      Dim shank As Integer = -1
      For Each part As String In parts.Skip(1).Select(Function(p) p.Trim())
        If part.StartsWith("SHANKIJK=", StringComparison.OrdinalIgnoreCase) Then
          shank = 0
          part = part.Substring(9)
        ElseIf part.StartsWith("RADIUS=", StringComparison.OrdinalIgnoreCase) Then
          Radius = Double.Parse(part.Substring(7), CultureInfo.InvariantCulture)
          Continue For
        End If
        If shank >= 0 AndAlso shank < 3 Then
          _shank(shank) = Double.Parse(part, CultureInfo.InvariantCulture)
          shank += 1
        End If
      Next
    End Sub

    Public Sub GetShankVector(ByRef i As Double, ByRef j As Double, ByRef k As Double)
      i = _shank(0)
      j = _shank(1)
      k = _shank(2)
    End Sub
  End Class

  Public Class Probes
    Friend ReadOnly ByName As New Dictionary(Of String, Probe)

    Public Function Item(name As String) As Probe
      Dim result As Probe = Nothing
      ByName.TryGetValue(name, result)
      Return result
    End Function
  End Class

  Public Class Probe
    Public ReadOnly Property Tips As New Tips()
  End Class

  Public Class Tips
    Friend ReadOnly ById As New Dictionary(Of String, Tip)

    Public Function Item(tipId As String) As Tip
      Dim result As Tip = Nothing
      ById.TryGetValue(tipId, result)
      Return result
    End Function
  End Class

  Public Class Tip
    Public Property diam As Double
  End Class

End Namespace
