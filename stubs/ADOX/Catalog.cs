// Stand-in for the ADOX COM catalog (Microsoft ADO Ext.): Access files are SQLite files here, so
// Create makes the empty SQLite database file named by the connection string's Data Source.
using System;
using System.IO;
using System.Runtime.InteropServices;
using Mono.Data.Sqlite;

namespace ADOX
{
    public class Catalog
    {
        /// <summary>Creates the empty database; like the COM class, failures (an existing file
        /// too) come as a COMException.</summary>
        public void Create(string ConnectString)
        {
            string file = null;
            foreach (string part in ConnectString.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && part.Substring(0, eq).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase))
                    file = part.Substring(eq + 1).Trim().Trim('"');
            }
            if (Path.DirectorySeparatorChar == '/' && file != null) file = file.Replace('\\', '/');
            try
            {
                if (string.IsNullOrEmpty(file)) throw new ArgumentException("No Data Source in " + ConnectString);
                if (File.Exists(file)) throw new IOException("Database already exists: " + file);
                using (var cn = new SqliteConnection("Data Source=" + file))
                {
                    cn.Open();
                    using (var cmd = new SqliteCommand("PRAGMA user_version = 0", cn)) cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex) when (!(ex is COMException))
            {
                throw new COMException(ex.Message, ex);
            }
        }
    }
}
