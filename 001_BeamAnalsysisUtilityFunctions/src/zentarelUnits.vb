'Modelling units
Option Explicit
Module zentarelUnits
  ''' <summary>
  ''' Multiplies every element's E by 10^9 in place.
  ''' </summary>
  Sub DoYmeValues()
    Dim i As Integer
    For i = 1 To mod_nEl
      mod_yMe(i) = mod_yMe(i) * 1000000000
    Next i
  End Sub
  Sub DoSmaValues()
    Dim i As Integer
    For i = 1 To mod_nEl
      mod_sMa(i) = mod_sMa(i) * 0.00000001
    Next i
  End Sub
End Module
