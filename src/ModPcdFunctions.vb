Imports CsHMFConnect

Module ModPcdFunctions

  ''' <summary>
  ''' Shared connection state for the whole program. PcdConnect sets PcdApp, and PcdRelease clears
  ''' every one of these.
  ''' </summary>
  Public PcdApp As PCDLRN.Application

  Public PcdPart As PCDLRN.PartProgram
  Public PcdCmds As PCDLRN.Commands
  Public PcdCmd As PCDLRN.Command
  Public PcdProbes As PCDLRN.Probes
  Public PcdProbe As PCDLRN.Probe
  Public PcdTip As PCDLRN.Tip

  ''' <summary>
  ''' Returns True if at least one process with this name is running.
  ''' </summary>
  Public Function ProcessActive(Optional processName As String = "PCDLRN") As Boolean

    Dim prozesse As Process() = Nothing

    Try
      ' Suche nach laufenden Prozessen mit dem angegebenen Namen
      prozesse = Process.GetProcessesByName(processName)

      ' Prüfe, ob Prozesse gefunden wurden
      Return prozesse.Length > 0

    Catch ex As UnauthorizedAccessException
      MessageBox.Show($"Zugriff auf Prozess '{processName}' verweigert: {ex.Message}")
      Return False
    Catch ex As Exception
      MessageBox.Show($"Error during process search: {ex.Message}")
      Return False
    Finally
      ' Freigabe der Prozess-Ressourcen
      If prozesse IsNot Nothing Then
        ' The Process objects are only needed for the count, so each is disposed before returning.
        For Each p In prozesse
          p?.Dispose()
        Next
      End If
    End Try
  End Function

  Public Function ChkPcdProcess() As Boolean
    If Not ProcessActive("PCDLRN") Then
      Return False
    Else
      Return True
    End If
  End Function


  Public Function PcdConnect() As Boolean
    Try
      ' Prüfen, ob der PCDLRN-Prozess aktiv ist
      If Not ChkPcdProcess() Then
        MessageBox.Show("The PCDLRN process is not active. Please start the application first.")
        Return False
      End If

      ' An existing PcdApp is reused while PCDLRN still answers it.
      If PcdApp IsNot Nothing Then
        Try
          ' A call on an instance that PCDLRN has already released fails, and a new one is requested.
          Dim visible As Boolean = PcdApp.Visible
          Return True
        Catch
          ' Ignorieren, falls die Instanz bereits freigegeben wurde
          PcdApp = Nothing
        End Try
      End If
      PcdApp = GetObject("", "PCDLRN.Application")
      ' Blocks until PCDLRN reports ready, bounded by the argument 60, before any other call is
      ' made on it.
      PcdApp.WaitUntilReady(60)

      ' Überprüfen, ob das COM-Objekt erfolgreich instanziiert wurde
      If PcdApp Is Nothing Then
        MessageBox.Show("Error: PCDLRN.Application could not be instantiated..")
        Return False
      End If

      ' Anwendung sichtbar machen
      PcdApp.Visible = True
      Return True

    Catch ex As Exception
      MessageBox.Show($"Error connecting to PCDLRN: {ex.Message}" & vbCrLf & $"StackTrace: {ex.StackTrace}")
      ' Clearing PcdApp on failure makes the next call request a new COM object instead of reusing
      ' this one.
      PcdApp = Nothing
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Releases dependent objects first and the application last. Each field is set to Nothing so a
  ''' later PcdConnect reconnects.
  ''' </summary>
  Public Sub PcdRelease()
    Try
      ' Prüfen und stufenweise Freigabe aller COM-Objekte
      If PcdTip IsNot Nothing Then
        ' Decrements the runtime wrapper's reference count; the following Nothing keeps later code
        ' from using the released wrapper.
        Runtime.InteropServices.Marshal.ReleaseComObject(PcdTip)
        PcdTip = Nothing
      End If

      If PcdProbe IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(PcdProbe)
        PcdProbe = Nothing
      End If

      If PcdProbes IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(PcdProbes)
        PcdProbes = Nothing
      End If

      If PcdCmd IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(PcdCmd)
        PcdCmd = Nothing
      End If

      If PcdCmds IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(PcdCmds)
        PcdCmds = Nothing
      End If

      If PcdPart IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(PcdPart)
        PcdPart = Nothing
      End If

      ' Abschließend die Hauptanwendung freigeben
      If PcdApp IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(PcdApp)
        PcdApp = Nothing
      End If

    Catch ex As Exception
      MessageBox.Show($"Error releasing COM objects: {ex.Message}")
    End Try
  End Sub

  ''' <summary>
  ''' Same steps as PcdConnect, but run on a thread-pool thread so the caller is not blocked during
  ''' WaitUntilReady.
  ''' </summary>
  Public Async Function PcdConnectAsync() As Task(Of Boolean)
    Return Await Task.Run(
     Function()
       Try
         ' Prüfen, ob der PCDLRN-Prozess aktiv ist
         If Not ChkPcdProcess() Then
           MessageBox.Show("The PCDLRN process is not active. Please start the application first.")
           Return False
         End If

         If PcdApp IsNot Nothing Then
           Try
             Dim visible As Boolean = PcdApp.Visible
             Return True
           Catch
             ' Ignorieren, falls die Instanz bereits freigegeben wurde
             PcdApp = Nothing
           End Try
         End If
         PcdApp = GetObject("", "PCDLRN.Application")
         PcdApp.WaitUntilReady(60)

         ' Überprüfen, ob das COM-Objekt erfolgreich instanziiert wurde
         If PcdApp Is Nothing Then
           MessageBox.Show("Error: PCDLRN.Application could not be instantiated..")
           Return False
         End If

         ' Anwendung sichtbar machen
         PcdApp.Visible = True
         Return True

       Catch ex As Exception
         MessageBox.Show($"Error connecting to PCDLRN: {ex.Message}" & vbCrLf & $"StackTrace: {ex.StackTrace}")
         PcdApp = Nothing
         Return False
       End Try
     End Function
     )
  End Function

End Module
