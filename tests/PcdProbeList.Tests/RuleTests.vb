''' <summary>The rules the jobs rest on: tip IDs, the comparison and the JSON files.</summary>
Public Class RuleTests
  Private _folder As String
  Private _processor As ProbeProcessor

  <SetUp>
  Public Sub NewProcessor()
    ' A fresh folder for each test gives the logger its own log.txt, so the error count at the end
    ' sees only this test's lines.
    _folder = Path.Combine(Path.GetTempPath(), "PcdProbeList.Tests", Guid.NewGuid().ToString("N"))
    _processor = New ProbeProcessor(New SimpleLogger(_folder))
  End Sub

  ''' <summary>
  ''' Only the two IDs are set, which is all the matching in GetMissingProbes needs.
  ''' </summary>
  Private Function Tip(probeId As String, tipId As String) As ClassProbe
    Return New ClassProbe With {.Probe_ID = probeId, .Tip_ID = tipId}
  End Function

  <Test>
  Public Sub ParseTipId_SplitsFixedAndWristIds_AndKeepsLittleOfBlankOrShortOnes()
    ' The second argument picks the form. True splits a fixed tip ID into letters and number.
    ' False gives a wrist ID's tip number and signed angles, without the letters.
    Assert.That(_processor.ParseTipId("TIP10", True), [Is].EqualTo({"TIP", "10"}))
    Assert.That(_processor.ParseTipId("T2A-90B180", False), [Is].EqualTo({"2", "-90", "180"}))
    ' A blank ID gives no parts. IDs too short for every part keep only what they hold: "TI" gives
    ' itself and "T7" gives its number.
    Assert.That(_processor.ParseTipId(" ", False), [Is].Empty)
    Assert.That(_processor.ParseTipId("TI", True), [Is].EqualTo({"TI"}))
    Assert.That(_processor.ParseTipId("T7", False), [Is].EqualTo({"7"}))
  End Sub

  <Test>
  Public Sub ExtractTipData_TakesNumberAndAnglesByProbeType()
    ' Nothing as the first argument leaves the diameter at 0. The STAR tip takes its number from
    ' the digits after TIP and gets zero angles.
    Assert.That(_processor.ExtractTipData(Nothing, "STAR", "TIP4").ToString(), [Is].EqualTo("STAR; TIP4;4; 0, 0, 0; 0;"))
    ' A wrist ID may carry a C angle, here 5.
    Assert.That(_processor.ExtractTipData(Nothing, "WRIST", "T2A-90B180C5").ToString(), [Is].EqualTo("WRIST; T2A-90B180C5;2; -90, 180, 5; 0;"))
    ' An empty ID gives Nothing rather than a row.
    Assert.That(_processor.ExtractTipData(Nothing, "WRIST", ""), [Is].Null)
  End Sub

  <Test>
  Public Sub GetMissingProbes_NoneWithoutPcDmisTips_AllWithoutEB_AndMatchesIgnoringCase()
    Dim pcd As New CollectionProbes From {Tip("P1", "T1A0B0"), Tip("P1", "T1A90B0"), Tip("P2", "TIP1")}
    ' With no PC-DMIS tips nothing is missing. With no EB collection, whether Nothing or empty,
    ' every PC-DMIS tip is missing.
    Assert.That(_processor.GetMissingProbes(New CollectionProbes(), pcd), [Is].Empty)
    Assert.That(_processor.GetMissingProbes(pcd, Nothing), [Is].EqualTo(pcd))
    Assert.That(_processor.GetMissingProbes(pcd, New CollectionProbes()), [Is].EqualTo(pcd))
    Dim eb As New CollectionProbes From {Tip("p1", "t1a0b0"), Tip("P2", "TIP2")}
    ' p1/t1a0b0 matches P1/T1A0B0 despite the case difference, while P2/TIP2 does not match
    ' P2/TIP1. That leaves T1A90B0 and TIP1.
    Assert.That(_processor.GetMissingProbes(pcd, eb).Select(Function(t) t.Tip_ID), [Is].EqualTo({"T1A90B0", "TIP1"}))
  End Sub

  <Test>
  Public Sub ReadFromJsonFile_GivesNothingAndLogsAnError_ForAMissingFileOrBadJson()
    Dim handler As New ProbeFilesHandler(New SimpleLogger(_folder))
    Dim bad As String = Path.Combine(_folder, "bad.json")
    File.WriteAllText(bad, "[{ not json")
    ' A missing file and a file of broken JSON both give Nothing instead of throwing.
    Assert.That(handler.ReadFromJsonFile(Of CollectionProbes)(Path.Combine(_folder, "none.json")), [Is].Null)
    Assert.That(handler.ReadFromJsonFile(Of CollectionProbes)(bad), [Is].Null)
    Dim errors As String() = File.ReadAllLines(Path.Combine(_folder, "log.txt")).Where(Function(l) l.Contains("[ERROR] [ReadFromJsonFile]")).ToArray()
    ' The two failures leave two ERROR lines from ReadFromJsonFile, and the second one, for the
    ' bad file, names a JSON error.
    Assert.That(errors, Has.Length.EqualTo(2))
    Assert.That(errors(1), Does.Contain("JSON error"))
  End Sub
End Class
