/*
 * Returns fixed SQL text for the config and cache tables; callers run it. `reset_2` and `reset_3`
 * empty `tb_website` and `tb_search`, `reset_sql` puts `lastUpDate` back to a fixed old date, and
 * `update_sql` stamps the current time.
 */
using System;
using System.Web;
using System.Data.SqlClient;

namespace CDNAPI
{
    /// <summary>
    /// 更新配置的专用数据操作类
    /// </summary>
    public static class clsConfig
    {
        #region 数据库语句
        public static string reset_2()
        {
            return "delete from tb_website";
        }
        public static string reset_3()
        {
            return "delete from tb_search";
        }
        public static string reset_sql()
        {
            return "update tb_config set [lastUpDate]='2000-1-1' where [id]=1";
        }
        public static string select_sql()
        {
            return "select [lastUpDate] from tb_config where [id]=1";
        }
        public static string update_sql()
        {
            // `DateTime.Now.ToString()` uses the server culture, so the database must parse that
            // format.
            return "update tb_config set [lastUpDate]='"+DateTime.Now.ToString()+"' where [id]=1";
        }
        #endregion
    }
}
