' Converts values of its unit type to and from the base unit using a factor of 1000 times the
' shared molecular weight. Any other unit of the same type is routed through the base unit first.
Namespace units
   Public Class MolPerLiter
      Inherits Unit
      Public Shared molecular_weight As Double = 1.0
      Public Sub New(ByVal name As String, ByVal type As UnitType)
         MyBase.New(name, type)
      End Sub
      Public Overrides Function convertFrom(ByVal value As Double, ByRef unit As Unit, Optional ByVal isIntervalValue As Boolean = False) As Double
         If (Me.myUnitType.Equals(unit.myUnitType)) Then
            If unit.Equals(mType.getBaseUnit()) Then
               ' With the default molecular weight of 1, a base value of 2500 becomes 2.5;
               ' changing molecular_weight affects every instance at once.
               Return value / (1000.0 * MolPerLiter.molecular_weight)
            Else
               Return Me.convertFrom(mType.getBaseUnit().convertFrom(value, unit), mType.getBaseUnit())
            End If
         End If
         Return Double.NaN
      End Function
      Public Shadows Function convertTo(ByVal value As Double, ByVal unit As Unit, Optional ByVal isIntervalValue As Boolean = False) As Double
         If unit.Equals(mType.getBaseUnit()) Then
            Return value * (1000.0 * MolPerLiter.molecular_weight)
         Else
            Return unit.convertFrom(convertTo(value, Me.myUnitType.getBaseUnit()), mType.getBaseUnit)
         End If
      End Function
   End Class
End Namespace
