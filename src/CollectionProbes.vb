''' <summary>
''' List of ClassProbe records, created empty or filled from a given collection.
''' </summary>
Public Class CollectionProbes
  Inherits List(Of ClassProbe)

  Public Sub New()
  End Sub

  Public Sub New(collection As ICollection(Of ClassProbe))
    MyBase.New(collection)
  End Sub

End Class
