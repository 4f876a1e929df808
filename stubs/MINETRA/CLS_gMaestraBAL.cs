// Stand-in for the maker's Guardata business class (LORVAVEX.MINETRA.Satelites.Guardata.Core),
// which is not to be had: the monthly summary by grouping, the cancelling of a document, and the
// save of a document's grouping and fiscal year, on the ledger table of book gMaestraSAT.
using System;
using System.Data;
using System.Linq;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects;

namespace LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
{
    public class CLS_gMaestraBAL
    {
        /// <summary>The month names that the Mes column holds, January first.</summary>
        public static readonly string[] Meses = { "Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre" };

        string HeaderTable
        {
            get { return new CLS_MAESTRA { ConnectionString = GLOBAL.CONFIG.SystemConnectionString }.GetHeaderTableName("gMaestraSAT"); }
        }

        /// <summary>A line per grouping of the month: its documents and their total in pesos.</summary>
        public DataTable GetResumenMensual(int Anio, int Mes, bool IncluirCanceladas, string Origen)
        {
            string[] origenes = Origen.Split(',').Select(x => x.Trim().Trim('\'').Replace("''", "'")).ToArray();
            string lista = string.Join(", ", origenes.Select((x, i) => "@p" + (i + 3)));
            return SqlHelper.ExecuteDatatable(
                "SELECT COALESCE(AgrupacionId, 0) AS AgrupacionId, COUNT(*) AS Documentos, SUM(CASE WHEN TipoDeCambio > 0 AND Moneda NOT IN ('MXN', 'PESOS') THEN Total * TipoDeCambio ELSE Total END) AS Total " +
                $"FROM {HeaderTable} WHERE NUM_DOC > 0 AND Año = @p0 AND Mes = @p1 AND (@p2 = 1 OR COALESCE(Cancelado, 0) = 0) AND Origen IN ({lista}) GROUP BY COALESCE(AgrupacionId, 0) ORDER BY 1",
                GLOBAL.CONFIG.SystemConnectionString, new object[] { Anio, Meses[Mes - 1], IncluirCanceladas ? 1 : 0 }.Concat(origenes).ToArray());
        }

        public bool CancelOnSatellite(CLS_gMaestraInfo info, CLS_gMaestraInfo.FieldNames fields)
        {
            return SqlHelper.ExecuteNonQuery($"UPDATE {HeaderTable} SET {fields.Cancelado} = @p0, {fields.Informacion} = @p1, {fields.FechaCambioEstatus} = @p2 WHERE {fields.ID} = @p3",
                GLOBAL.CONFIG.SystemConnectionString, info.Cancelado, info.Informacion, info.FechaCambioEstatus, info.ID) > 0;
        }

        /// <summary>Saves the document's grouping and fiscal year.</summary>
        public bool Save(CLS_gMaestraInfo info, CLS_gMaestraInfo.FieldNames fields)
        {
            return SqlHelper.ExecuteNonQuery($"UPDATE {HeaderTable} SET {fields.AgrupacionId} = @p0, {fields.Año} = @p1 WHERE {fields.ID} = @p2",
                GLOBAL.CONFIG.SystemConnectionString, info.AgrupacionId, info.Año, info.ID) > 0;
        }
    }
}
