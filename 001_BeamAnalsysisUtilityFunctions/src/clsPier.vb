' Describes one support node: its position, restraint flags, spring flexibility, and the reaction
' and deflection found for it. Initialize sets the flags from a support type and node number.
' Assigning Deflection records the reaction and, unless the node is free, sets the deflection to
' -reaction × Flex, which clsSpan reads as Defl.
Imports SMath.Manager
Imports SMath.Math.Symbolic

Public Class clsPier

    Public Flex As Double
    Public x As Double
    Public ID As Integer
    Public Free As Boolean
    Public Defl As Double
    Public Settlement As Double
    Public Reaction As Double
    Public Ky As Double
    Public Kx As Double
    Public Kmz As Double
    Public Kxz As Double
    Public Typ As Integer

    ''' <summary>
    ''' FIXED and FreeEND are stored in Typ as ROLLER, so the end-node checks below must read TmpType, which
    ''' keeps the type as passed in.
    ''' </summary>
    Public Sub Initialize(ByVal Node As Integer, ByVal Ls As Double, ByVal sType As Integer, ByVal NodeCnt As Integer)
        Dim TmpType As Integer = sType
        ID = Node
        x = Ls
        If sType = FreeEND Then sType = ROLLER
        If sType = FIXED Then sType = ROLLER
        Typ = sType
        Ky = -1
        Kmz = 0
        Kx = 0
        If sType = HINGE Then Ky = 0
        Select Case Node
            Case 1
                Select Case TmpType
                    Case FIXED
                        Kmz = -1
                        Kx = 0
                    Case FreeEND
                        Ky = 0
                        Kmz = 0
                        Kx = 0
                        Free = True
                    Case Else

                End Select
            Case NodeCnt
                Select Case TmpType
                    Case FIXED
                        Kmz = -1
                        Kx = 0
                    Case FreeEND
                        Ky = 0
                        Kmz = 0
                        Kx = 0
                        Free = True
                    Case Else

                End Select
        End Select
    End Sub

    ''' <summary>
    ''' The setter takes a reaction, not a deflection. Reaction is always stored, and Defl becomes
    ''' -value*Flex, so 500 with Flex 0.002 gives -1. A free end keeps its earlier Defl.
    ''' </summary>
    Public Property Deflection() As Double
        Get
            Return Defl
        End Get
        Set(ByVal value As Double)
            Reaction = value
            If Free = True Then Exit Property
            Defl = -value * Flex
        End Set
    End Property

    Public Sub MakeVerticalSpringRigid()
        Flex = 0
        Ky = -1
    End Sub
End Class
