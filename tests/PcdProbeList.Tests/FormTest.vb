Imports System.Reflection

''' <summary>
''' Starts the PC-DMIS stand-in as a running process named PCDLRN, as the README's start command
''' does: a copy of the mono runtime under that name runs PCDLRN.exe.
''' </summary>
<SetUpFixture>
Public Class StandIns
  Private Shared _pcdlrn As Process

  <OneTimeSetUp>
  Public Shared Sub StartPcdlrn()
    Dim dir As String = TestContext.CurrentContext.TestDirectory
    Dim runtime As String = Path.Combine(dir, "PCDLRN")
    If Not File.Exists(runtime) Then File.Copy(Process.GetCurrentProcess().MainModule.FileName, runtime)
    _pcdlrn = Process.Start(New ProcessStartInfo(runtime, "PCDLRN.exe") With {.WorkingDirectory = dir, .UseShellExecute = False})
  End Sub

  <OneTimeTearDown>
  Public Shared Sub StopPcdlrn()
    _pcdlrn.Kill()
    _pcdlrn.WaitForExit()
  End Sub
End Class

''' <summary>
''' Each test starts the program afresh on a copy of stubs/sample, and answers the dialogs it shows:
''' a message box is recorded in Messages and answered with Reply, any other dialog goes to OnDialog.
''' </summary>
<Apartment(Threading.ApartmentState.STA)>
Public MustInherit Class FormTest
  Protected Main As FormMain
  Protected Folder As String
  Protected ReadOnly Messages As New List(Of String)
  Protected Reply As String
  Protected OnDialog As Action(Of Form)
  Private ReadOnly _answered As New HashSet(Of Form)
  Private WithEvents Watch As Timer

  Protected ReadOnly Property ProgramFolder As String = TestContext.CurrentContext.TestDirectory

  Protected ReadOnly Property LogFile As String = Path.Combine(ProgramFolder, "Logs", "log.txt")

  Protected ReadOnly Property Routine As String
    Get
      Return Path.Combine(Folder, "Housing_OP10.txt")
    End Get
  End Property

  <SetUp>
  Public Sub CopySample()
    Folder = Path.Combine(Path.GetTempPath(), "PcdProbeList.Tests", Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(Folder)
    For Each file As String In Directory.GetFiles(Path.Combine(ProgramFolder, "sample"))
      IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
    Next
    Environment.SetEnvironmentVariable("PCDLRN_PARTPROGRAM", Routine)
    Environment.SetEnvironmentVariable("HEXMF_PROBES", Path.Combine(Folder, "HexMFProbes.json"))
    If IO.File.Exists(LogFile) Then IO.File.Delete(LogFile)
    ' A new start of the program: no PC-DMIS objects held yet.
    PcdApp = Nothing
    PcdPart = Nothing
    PcdCmds = Nothing
    PcdCmd = Nothing
    Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
    Reply = "OK"
    OnDialog = Sub(dialog) dialog.DialogResult = DialogResult.Cancel
    Messages.Clear()
    Watch = New Timer With {.Interval = 100}
    Watch.Start()
  End Sub

  <TearDown>
  Public Sub EndProgram()
    CloseProgram()
    Watch.Stop()
  End Sub

  Protected Sub CloseProgram()
    If Main IsNot Nothing AndAlso Not Main.IsDisposed Then
      Main.Close()
      Main.Dispose()
    End If
    Main = Nothing
  End Sub

  ''' <summary>Opens FormMain as the program does and waits for its connection to PC-DMIS.</summary>
  Protected Sub Start()
    Main = New FormMain()
    Main.Show()
    WaitFor(Function() Main.TimerPartOpened.Enabled OrElse Messages.Count > 1)
  End Sub

  ''' <summary>Lets the form work until the condition holds, ten seconds at most.</summary>
  Protected Function WaitFor(condition As Func(Of Boolean)) As Boolean
    Dim clock As Stopwatch = Stopwatch.StartNew()
    Do Until condition() OrElse clock.Elapsed.TotalSeconds > 10
      Application.DoEvents()
      Threading.Thread.Sleep(20)
    Loop
    Return condition()
  End Function

  Protected Function Tips(grid As DataGridView) As List(Of ClassProbe)
    Return grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) CType(r.DataBoundItem, ClassProbe)).ToList()
  End Function

  Protected Function Names(list As ListBox) As String()
    Return list.Items.Cast(Of String)().ToArray()
  End Function

  Protected Function BaseTitle() As String
    Return $"PcdProbeList Version {GetType(FormMain).Assembly.GetName().Version}"
  End Function

  Private Sub Watch_Tick(sender As Object, e As EventArgs) Handles Watch.Tick
    Watch.Stop()
    For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso _answered.Add(f)).ToArray()
      If dialog.GetType().Name = "MessageBoxForm" Then
        Messages.Add(CStr(dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)))
        Dim buttons As Button() = dialog.Controls.OfType(Of Button)().ToArray()
        Call If(buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = Reply), buttons(0)).PerformClick()
      Else
        OnDialog(dialog)
      End If
    Next
    Watch.Start()
  End Sub
End Class
