''' <summary>
''' Holds one probe tip record (probe and tip IDs, tip number, the values A, B, C and tip diameter),
''' which ToString joins into one separated text line.
''' </summary>
Public Class ClassProbe

  Public Overloads Overrides Function ToString() As String
    Return $"{Probe_ID}; {Tip_ID};{Tip_Number}; {A}, {B}, {C}; {Tip_Diameter};"
  End Function

  Public Overridable Property Probe_ID As String

  Public Overridable Property Tip_ID As String

  Public Overridable Property Tip_Number As Integer

  Public Overridable Property A As Double

  Public Overridable Property B As Double

  Public Overridable Property C As Double

  Public Overridable Property Tip_Diameter As Double

End Class
