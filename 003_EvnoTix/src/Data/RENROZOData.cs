using System.Data;
using DrareRel;

namespace EvnoTix.Data
{
    /// <summary>
    /// Runs SQL for the controllers through DrareRel.Common, on its one shared connection.
    /// </summary>
    public class RENROZOData
    {
        public DataTable SQLWithResults(string sql, bool keepAlive = false)
        {
            return Common.SQLWithResults(sql, keepAlive);
        }

        public string SQLImmediate(string sql, bool leaveOpen = false)
        {
            return Common.SQLImmediate(sql, leaveOpen);
        }
    }
}
