// Stand-in for the GEODSS database utilities (MyDBUtils) over the Jet engine. Access files are
// SQLite files here: each call opens the file with Mono.Data.Sqlite and runs the caller's Jet SQL
// once JetSql has translated it.
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Mono.Data.Sqlite;

namespace Melvorix.GEODSS.ANNGeoInputs
{
    public class MyDBUtils
    {
        private readonly string m_file;
        private readonly bool m_readOnly;

        public MyDBUtils(string dbFile, bool openReadOnly)
        {
            m_file = dbFile;
            m_readOnly = openReadOnly;
        }

        /// <summary>Rows of a Jet SELECT (or TRANSFORM) as a table named tableName.</summary>
        public DataTable GetTableFromDB(string sql, string tableName, bool ignoreErrors = false)
        {
            var table = new DataTable(tableName);
            try
            {
                using (var cn = JetSql.Open(m_file, m_readOnly))
                using (var cmd = new SqliteCommand(cn))
                {
                    JetSql.Prepare(cmd, sql);
                    using (var rd = cmd.ExecuteReader())
                    {
                        var rows = new List<object[]>();
                        for (object[] row; rd.Read(); rows.Add(row)) rd.GetValues(row = new object[rd.FieldCount]);
                        for (int i = 0; i < rd.FieldCount; i++)
                        {
                            // A column without a declared type gets its values' type; whole and
                            // decimal numbers together (IIf(IsNull(x),0,x)) give Double.
                            var types = rows.Where(r => !(r[i] is DBNull)).Select(r => r[i].GetType()).Distinct().ToList();
                            Type type = types.Count == 0 ? rd.GetFieldType(i) : types.Count == 1 ? types[0]
                                : types.All(t => t == typeof(long) || t == typeof(double)) ? typeof(double) : typeof(object);
                            string name = rd.GetName(i);
                            for (int n = 1; table.Columns.Contains(name); n++) name = rd.GetName(i) + n;
                            table.Columns.Add(name, type);
                        }
                        foreach (object[] row in rows) table.Rows.Add(row);
                    }
                }
            }
            catch (Exception) when (ignoreErrors) { }
            return table;
        }

        /// <summary>Runs a Jet action query: INSERT, UPDATE, DELETE, SELECT INTO, CREATE PROC, DROP PROC.</summary>
        public void ExecuteQuery(string sql, bool ignoreErrors)
        {
            try
            {
                using (var cn = JetSql.Open(m_file, m_readOnly))
                using (var cmd = new SqliteCommand(cn))
                {
                    if (JetSql.SavedQuery(cn, sql)) return;
                    JetSql.Prepare(cmd, sql);
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception) when (ignoreErrors) { }
        }

        /// <summary>The named column of the query's first row; Nothing when there is no row.</summary>
        public object GetSingleRowValueFromDB(string sql, string columnName)
        {
            DataTable table = GetTableFromDB(sql, "SingleRow");
            return table.Rows.Count > 0 ? table.Rows[0][columnName] : null;
        }

        public bool TableExist(string tableName)
        {
            using (var cn = JetSql.Open(m_file, m_readOnly))
                return JetSql.Exists(cn, tableName);
        }

        /// <summary>Creates the table named table.TableName with its columns.</summary>
        public void CreateTableInDB(DataTable table)
        {
            string columns = string.Join(", ", table.Columns.Cast<DataColumn>()
                .Select(c => JetSql.Quote(c.ColumnName) + " " + SqlType(c.DataType)));
            using (var cn = JetSql.Open(m_file, m_readOnly))
                JetSql.Exec(cn, "CREATE TABLE " + JetSql.Quote(table.TableName) + " (" + columns + ")");
        }

        /// <summary>Appends the rows of the table to the database table of the same name.</summary>
        public void InsertValuesInDBTable(DataTable table)
        {
            var names = table.Columns.Cast<DataColumn>().Select(c => JetSql.Quote(c.ColumnName));
            var marks = table.Columns.Cast<DataColumn>().Select(c => "@p" + c.Ordinal);
            using (var cn = JetSql.Open(m_file, m_readOnly))
            using (var tx = cn.BeginTransaction())
            using (var cmd = new SqliteCommand("INSERT INTO " + JetSql.Quote(table.TableName) + " (" + string.Join(", ", names) +
                                               ") VALUES (" + string.Join(", ", marks) + ")", cn, tx))
            {
                foreach (DataRow row in table.Rows)
                {
                    cmd.Parameters.Clear();
                    foreach (DataColumn c in table.Columns) cmd.Parameters.AddWithValue("@p" + c.Ordinal, row[c]);
                    cmd.ExecuteNonQuery();
                }
                tx.Commit();
            }
        }

        public void DeleteExistingTables(string tableName)
        {
            using (var cn = JetSql.Open(m_file, m_readOnly))
                JetSql.Exec(cn, "DROP TABLE IF EXISTS " + JetSql.Quote(tableName));
        }

        private static string SqlType(Type type)
        {
            if (type == typeof(string)) return "TEXT";
            if (type == typeof(DateTime)) return "DATETIME";
            if (type == typeof(bool)) return "BIT";
            if (type == typeof(float) || type == typeof(double) || type == typeof(decimal)) return "DOUBLE";
            return type.IsPrimitive ? "INTEGER" : "";
        }
    }
}
