using System.Configuration;

namespace AuditaNETConsumoZ.Properties
{
    /// <summary>The program's settings, in App.config.</summary>
    public sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        /// <summary>The database, a SQLite connection string.</summary>
        [ApplicationScopedSetting, DefaultSettingValue("Data Source=consumoz.db")]
        public string ConnectionString
        {
            get { return (string)this["ConnectionString"]; }
            set { this["ConnectionString"] = value; }
        }

        /// <summary>The user's initials, a plain stand-in for signing in.</summary>
        [ApplicationScopedSetting, DefaultSettingValue("ADMIN")]
        public string Iniciales
        {
            get { return (string)this["Iniciales"]; }
            set { this["Iniciales"] = value; }
        }

        /// <summary>The origins that the window reads, as a list of quoted values.</summary>
        [ApplicationScopedSetting, DefaultSettingValue("'Clientes','Proveedores','Recibos de Nómina'")]
        public string Origenes
        {
            get { return (string)this["Origenes"]; }
            set { this["Origenes"] = value; }
        }
    }
}
