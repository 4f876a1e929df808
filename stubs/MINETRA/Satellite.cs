// Stand-in for the maker's satellite settings and log (LORVAVEX.MINETRA.Satellite.Current), which
// are not to be had: which satellite runs, the settings that the start makes for the window, and
// the log, one row in table Aud_Bitacora for each PushBitacora.
using System;
using LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using FieldNames = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames;

namespace LORVAVEX.MINETRA.Satellite.Current
{
    public enum SatelliteType { AuditaNET }

    public static class CLS_BitacoraBAL
    {
        public static void PushBitacora(string Proceso, string Archivo, string Ruta, int Numero, string Mensaje, string Origen, string Observaciones)
        {
            SqlHelper.ExecuteNonQuery("INSERT INTO Aud_Bitacora (Fecha, Usuario, Proceso, Archivo, Ruta, Numero, Mensaje, Origen, Observaciones) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                GLOBAL.CONFIG.SystemConnectionString, DateTime.Now, GLOBAL.gUsuario.Iniciales, Proceso, Archivo, Ruta, Numero, Mensaje, Origen, Observaciones);
        }
    }
}

namespace LORVAVEX.MINETRA.Satellite.Current.EntityObjects
{
    public class CLS_CurrentSettings
    {
        public bool ImportEspirit { get; set; }
        public CLS_gMaestraBAL m_gMaestraBAL = new CLS_gMaestraBAL();
        public FieldNames FieldsMaestra = new FieldNames();
    }
}
