Namespace SOG_UTIL
''' <summary>
''' Three public Double fields with no methods or checks.
''' </summary>
Public Class TEdgeType
    Public ymin As Double
    Public dx As Double
    Public x As Double
End Class
End Namespace
