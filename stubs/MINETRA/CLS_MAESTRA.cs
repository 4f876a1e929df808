// Stand-in for the maker's book catalogue reader (LORVAVEX.MINETRA.CoreFoundation), which is not
// to be had: a book's header and detail table names, read from the eBOOK catalogue table;
// an empty string when the book is not there.
using System;
using LORVAVEX.PROCNASA.DataAccess;

namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
{
    public class CLS_MAESTRA
    {
        public string ConnectionString { get; set; }

        public string GetHeaderTableName(string BookName)
        {
            return Convert.ToString(SqlHelper.ExecuteScalar("SELECT HeaderTableName FROM eBOOK WHERE BookName = @p0", ConnectionString, BookName));
        }

        public string GetDetailTableName(string BookName)
        {
            return Convert.ToString(SqlHelper.ExecuteScalar("SELECT DetailTableName FROM eBOOK WHERE BookName = @p0", ConnectionString, BookName));
        }
    }
}
