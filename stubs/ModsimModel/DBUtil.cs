// Stand-in for the network model's database helper (Melvorix.Modsim.NetworkUtils.DBUtil): reads tables
// of an output database, which here is an SQLite file opened with Mono.Data.Sqlite.
using System.Data;
using Mono.Data.Sqlite;

namespace Melvorix.Modsim.NetworkUtils
{
    public enum MSType { DEFAULT }

    public class DBUtil
    {
        private readonly string _file;
        private SqliteConnection _conn;

        /// <summary>Only the file is used; the other arguments of the original signature are accepted as given.</summary>
        public DBUtil(string file, bool flag1, string delimiter, bool flag2, MSType type) { _file = Melvorix.Modsim.ModsimModel.Modsim.NativePath(file); }

        /// <summary>Throws when the file does not exist.</summary>
        public void Open()
        {
            _conn = new SqliteConnection("Data Source=" + _file + ";FailIfMissing=True");
            _conn.Open();
        }

        /// <summary>The query's result as a table of that name, or null when the query fails.</summary>
        public DataTable GetTable(string sql, string name)
        {
            try
            {
                DataTable table = new DataTable(name);
                using (SqliteDataAdapter adapter = new SqliteDataAdapter(sql, _conn)) adapter.Fill(table);
                return table;
            }
            catch (SqliteException)
            {
                return null;
            }
        }

        public void Close() { if (_conn != null) _conn.Close(); }
    }
}
