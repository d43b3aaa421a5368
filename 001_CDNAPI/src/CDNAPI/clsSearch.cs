/*
 * Builds SQL text for `tb_search` rows keyed by domain; callers execute it. The same cleaning is
 * applied in each builder so that inserts, lookups and updates agree on the key.
 */
using System;
using System.Linq;

namespace CDNAPI
{
    /// <summary>
    /// tb_Search 的摘要说明。
    /// </summary>
    public static class clsSearch
    {
        public static string GetList()
        {
            String sql = "select * from tb_search";
            return sql;
        }
        public static string insert_sql(string domain, int wsCenterServer, string wsDomainSys, int wsID, string wsServer)
        {
            // Quotes are removed from the domain ("a'b" becomes "ab"), while text values have
            // single quotes doubled ("O'Neil" becomes "O''Neil"). A null domain throws; null text
            // values become "". The integers go in unquoted.
            domain = domain.Replace("'", "").Replace("\"", "");
            wsDomainSys = (wsDomainSys ?? "").Replace("'", "''");
            wsServer = (wsServer ?? "").Replace("'", "''");
            string sql = "insert into tb_search ([domain],[wsCenterServer],[wsDomainSys],[wsID],[wsServer]) values('" + domain + "'," + wsCenterServer + ",'" + wsDomainSys + "'," + wsID + ",'" + wsServer + "')";
            return sql;
        }
        public static string select_sql(string domain)
        {
            // Applies the same stripping as the insert, so a lookup matches the key that was
            // stored.
            domain = domain.Replace("'", "").Replace("\"", "");
            return "select * from tb_search where [domain]='" + domain + "'";
        }
        public static string update_sql(string domain, int wsCenterServer, string wsDomainSys, int wsID, string wsServer)
        {
            domain = domain.Replace("'", "").Replace("\"", "");
            wsDomainSys = (wsDomainSys ?? "").Replace("'", "''");
            wsServer = (wsServer ?? "").Replace("'", "''");
            return "update tb_search set [wsCenterServer]=" + wsCenterServer + ",[wsDomainSys]='" + wsDomainSys + "',[wsID]=" + wsID + ",[wsServer]='" + wsServer + "' where [domain]='" + domain + "'";
        }
    }
}
