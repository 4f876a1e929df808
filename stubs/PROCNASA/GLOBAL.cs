// Stand-in for the maker's LORVAVEX.PROCNASA globals, which are not to be had: the settings that
// the start puts here (connection string and the signed-in user's initials) and the code reads.
namespace LORVAVEX.PROCNASA
{
    public static class GLOBAL
    {
        public static class CONFIG
        {
            public static string SystemConnectionString { get; set; }
        }

        public static class gUsuario
        {
            public static string Iniciales { get; set; }
        }
    }
}
