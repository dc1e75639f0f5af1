Namespace Global.WELNONO.BRValidation
    ' Business rule validation: OM_Report only creates it.
    Public Class ClsBRValidation
    End Class
End Namespace
