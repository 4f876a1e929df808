' Extends the inherited core entity with a ClaveProdServ string property and a constant giving its
' database field name.
Namespace EntityObjects
Public Class CLS_gMaestraInfo
    Inherits LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo

    Public Property ClaveProdServ As String

    Public Class DataBaseFieldNameEx
        Public Const ClaveProdServ As String = "ClaveProdServ"
    End Class


End Class
End Namespace
