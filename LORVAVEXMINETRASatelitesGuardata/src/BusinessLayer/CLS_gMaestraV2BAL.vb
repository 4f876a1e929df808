Namespace BusinessLayer
Public Class CLS_gMaestraV2BAL

    ''' <summary>
    ''' Reads the documents of the month within the origins in Origen, split into VIGENTES_LIST and
    ''' CANCELADOS_LIST, with their taxes: NOMBRES_IMPUESTOS, one row per tax name in column IMP,
    ''' and FACTURAS_IMPUESTOS, one row per document and tax with its Importe in pesos. A blank
    ''' Origen reads nothing.
    ''' </summary>
    Public Function GetDocumentos(ByVal Mes As String, ByVal Anio As Integer, ByVal FieldName As Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames, ByVal Origen As String) As Dictionary(Of String, Object)
        Dim Dal As New DataLayer.CLS_gMaestraV2DAL
        Dim Documentos As New List(Of EntityObjects.CLS_gMaestraInfo)
        If Not String.IsNullOrWhiteSpace(Origen) Then Documentos = Dal.GetEntityObjectsbyMesAño_Generic(Mes, Anio, False, FieldName, Origen)

        Dim NombresImpuestos As New DataTable
        Dim FacturasImpuestos As New DataTable
        If Documentos.Count > 0 Then
            Dim Ids As Object() = Documentos.Select(Function(x) CObj(x.ID)).ToArray()
            Dim Lista As String = String.Join(", ", Ids.Select(Function(x, i) "@p" & i))
            NombresImpuestos = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable($"SELECT DISTINCT IMP FROM gMaestraSAT_Impuestos WHERE NUM_DOC IN ({Lista}) ORDER BY IMP", Dal.ConnectionString, Ids)
            FacturasImpuestos = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(
                "SELECT I.NUM_DOC, I.IMP, SUM(CASE WHEN M.TipoDeCambio > 0 AND M.Moneda NOT IN ('MXN', 'PESOS') THEN I.Importe * M.TipoDeCambio ELSE I.Importe END) AS Importe " &
                $"FROM gMaestraSAT_Impuestos I INNER JOIN gMaestraSAT M ON M.NUM_DOC = I.NUM_DOC WHERE I.NUM_DOC IN ({Lista}) GROUP BY I.NUM_DOC, I.IMP", Dal.ConnectionString, Ids)
        End If

        Return New Dictionary(Of String, Object) From {
            {"NOMBRES_IMPUESTOS", NombresImpuestos},
            {"FACTURAS_IMPUESTOS", FacturasImpuestos},
            {"VIGENTES_LIST", Documentos.FindAll(Function(x) Not x.Cancelado)},
            {"CANCELADOS_LIST", Documentos.FindAll(Function(x) x.Cancelado)}
        }
    End Function

End Class
End Namespace
