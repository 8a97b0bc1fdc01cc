' Stand-in for PC-DMIS: not the host program, only the members PcdProbeList calls, working on a
' plain-text routine named by the environment variable PCDLRN_PARTPROGRAM.
Imports System.Threading

Namespace PCDLRN

  ''' <summary>Running PCDLRN.exe is the running PC-DMIS; it waits until it is ended.</summary>
  Module Program
    Sub Main()
      Thread.Sleep(Timeout.Infinite)
    End Sub
  End Module

  <Runtime.InteropServices.ProgId("PCDLRN.Application")>
  Public Class Application
    Private _events As ApplicationObjectEvents

    Public Property Visible As Boolean = True

    Public Function WaitUntilReady(seconds As Integer) As Boolean
      Return True
    End Function

    Public ReadOnly Property ActivePartProgram As PartProgram
      Get
        Return PartProgram.Active()
      End Get
    End Property

    Public ReadOnly Property ApplicationEvents As ApplicationObjectEvents
      Get
        If _events Is Nothing Then _events = New ApplicationObjectEvents()
        Return _events
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Watches the routine file: writing it opens the routine, deleting it closes it. The events are
  ''' raised on the thread that asked for them, as COM does for a Windows Forms program.
  ''' </summary>
  Public Class ApplicationObjectEvents
    Public Event OnOpenPartProgram(PartProg As PartProgram)
    Public Event OnClosePartProgram(PartProg As PartProgram)

    Private ReadOnly _context As SynchronizationContext = If(SynchronizationContext.Current, New SynchronizationContext())
    Private _open As PartProgram = PartProgram.Active()
    Private ReadOnly _watch As Timer

    Friend Sub New()
      _watch = New Timer(AddressOf Poll, Nothing, 500, 500)
    End Sub

    Private Sub Poll(state As Object)
      Dim current As PartProgram
      Try
        current = PartProgram.Active()
      Catch ex As Exception
        Return ' a routine still being written is read on the next poll
      End Try
      If current Is _open Then Return
      Dim closed As PartProgram = _open
      _open = current
      If current Is Nothing Then
        _context.Post(Sub() RaiseEvent OnClosePartProgram(closed), Nothing)
      Else
        _context.Post(Sub() RaiseEvent OnOpenPartProgram(current), Nothing)
      End If
    End Sub
  End Class

End Namespace
