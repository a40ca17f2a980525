''' <summary>
''' Exposes two fixed tolerances of 0.00001, one named for points and one for angles, as read-only
''' shared properties.
''' </summary>
Public Class Ces_Tolérence
    
    Private Const Cst_EqualPoint As Double = 0.00001
    Private Const Cst_EqualAngle As Double = 0.00001

    Public Shared ReadOnly Property EqualPoint
        Get
            Return Cst_EqualPoint
        End Get
    End Property
    Public Shared ReadOnly Property EqualAngle
        Get
            Return Cst_EqualAngle
        End Get
    End Property
End Class
