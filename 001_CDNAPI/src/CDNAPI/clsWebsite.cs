/*
 * Builds SQL text for `tb_website` rows keyed by domain, with the same cleaning rules and the same
 * statement shapes as `clsSearch`. Callers execute the returned strings.
 */
using System;
using System.Linq;

namespace CDNAPI
{
    /// <summary>
    /// tb_Website 的摘要说明。
    /// </summary>
    public class clsWebsite
    {
        /// <summary>
        /// 插入
        /// </summary>
        /// <param name="domain"></param>
        /// <param name="wsCenterServer"></param>
        /// <param name="wsDomainSys"></param>
        /// <param name="wsID"></param>
        /// <param name="wsServer"></param>
        /// <returns></returns>
        public static string insert_sql(string domain, int wsCenterServer, string wsDomainSys, int wsID, string wsServer)
        {
            // The domain loses every ' and " character. The two text values keep theirs with
            // single quotes doubled, so "a'b" becomes "a''b" inside the literal.
            domain = domain.Replace("'", "").Replace("\"", "");
            wsDomainSys = (wsDomainSys ?? "").Replace("'", "''");
            wsServer = (wsServer ?? "").Replace("'", "''");
            // The value order must match the column list: domain, `wsCenterServer`, `wsDomainSys`,
            // `wsID`, `wsServer`. Both integers are written without quotes.
            string sql = "insert into tb_website ([domain],[wsCenterServer],[wsDomainSys],[wsID],[wsServer]) values('" + domain + "'," + wsCenterServer + ",'" + wsDomainSys + "'," + wsID + ",'" + wsServer + "')";
            return sql;
        }
        /// <summary>
        /// 查询
        /// </summary>
        /// <param name="domain"></param>
        /// <returns></returns>
        public static string select_sql(string domain)
        {
            // Stripped the same way as the insert, so "a'b" is looked up as "ab", the key the
            // insert stored.
            domain = domain.Replace("'", "").Replace("\"", "");
            return "select * from tb_website where [domain]='" + domain + "'";
        }
        /// <summary>
        /// 更新
        /// </summary>
        /// <param name="domain"></param>
        /// <param name="wsCenterServer"></param>
        /// <param name="wsDomainSys"></param>
        /// <param name="wsID"></param>
        /// <param name="wsServer"></param>
        /// <returns></returns>
        public static string update_sql(string domain, int wsCenterServer, string wsDomainSys, int wsID, string wsServer)
        {
            domain = domain.Replace("'", "").Replace("\"", "");
            wsDomainSys = (wsDomainSys ?? "").Replace("'", "''");
            wsServer = (wsServer ?? "").Replace("'", "''");
            // Only rows whose domain equals the stripped name are updated; the domain itself is
            // never changed.
            return "update tb_website set [wsCenterServer]=" + wsCenterServer + ",[wsDomainSys]='" + wsDomainSys + "',[wsID]=" + wsID + ",[wsServer]='" + wsServer + "' where [domain]='" + domain + "'";
        }
    }
}
