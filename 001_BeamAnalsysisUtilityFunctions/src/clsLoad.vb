''' <summary>
''' Holds one load record: an integer type code, four Double fields and a comment string.
''' InitializeBasicLoads sets all of them in one call, and the comment defaults to empty.
''' </summary>
Public Class clsLoad
Public Typ As Integer, Wa, Wb, La, Lb As Double, Comm As String
  Sub InitializeBasicLoads(LoadType As Integer, Wa1 As Double, Wb1 As Double, La1 As Double, Lb1 As Double, Optional Comm1 As String = "")
    Typ = LoadType : Wa = Wa1 : Wb = Wb1 : La = La1 : Lb = Lb1 : Comm = Comm1
  End Sub
End Class
