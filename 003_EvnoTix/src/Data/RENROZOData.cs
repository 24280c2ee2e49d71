using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using DrareRel;
using EvnoTix.Models.VRPDB;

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

        /// <summary>
        /// Runs sql with each parameter's Value, as text, under its ParameterName.
        /// </summary>
        public DataTable SQLWithResults(string sql, List<RpQueryParameter> parameters)
        {
            return Common.SQLWithResults(sql, vParameters: parameters.Select(p => new SqlParameter(p.ParameterName, p.Value ?? "")).ToArray());
        }

        public string SQLImmediate(string sql, bool leaveOpen = false)
        {
            return Common.SQLImmediate(sql, leaveOpen);
        }
    }
}
