' Stand-in for the HexMF client and server: the server's object model, the probe and tip data the store holds.
Namespace LORROTIX

  Public Class Probe
    Public Property AssemblyName As String
    Public Property Tips As New List(Of Tip)
  End Class

  Public Class Tip
    Public Property Name As String
    Public Property Number As Integer
    Public Property Joints As New Joints()
    Public Property Diameter As New Diameter()
  End Class

  Public Class Joints
    Public Property A As Double
    Public Property B As Double
  End Class

  Public Class Diameter
    Public Property Nominal As Double
  End Class

End Namespace
