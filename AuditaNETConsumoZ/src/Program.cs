/*
 * Starts the WinForms app: it copies the connection string and the user's initials from Settings
 * into GLOBAL, then runs the main form set up for the AuditaNET satellite.
 */
using System;
using System.Windows.Forms;
using AuditaNETConsumoZ.Forms;
using AuditaNETConsumoZ.Properties;
using LORVAVEX.MINETRA.Satellite.Current;
using LORVAVEX.MINETRA.Satellite.Current.EntityObjects;
using LORVAVEX.PROCNASA;

namespace AuditaNETConsumoZ
{
    public static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(CreateMainForm());
        }

        /// <summary>Puts the settings into GLOBAL and makes the main window with the satellite's settings.</summary>
        public static xANC110013 CreateMainForm()
        {
            GLOBAL.CONFIG.SystemConnectionString = Settings.Default.ConnectionString;
            GLOBAL.gUsuario.Iniciales = Settings.Default.Iniciales;
            // The object initializer assigns CurrentSettings only after the form's constructor has
            // run, so that constructor can't use it.
            return new xANC110013 { CurrentSettings = new CLS_CurrentSettings(), CurrentSatellite = SatelliteType.AuditaNET };
        }
    }
}
