/*
 * Collects hydro target results from every database file ending in OUTPUT.mdb in one directory and
 * writes a performance summary per scenario to CSV. Read processes the files in parallel on the
 * thread pool and blocks until the last one finishes. Each reader adds its table and its file name
 * to two lists under a shared lock, so the lists stay paired, though in completion order rather
 * than file order. WriteAnalysis must come after Read, since it only formats what those lists
 * hold.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using ASquared;
using ASquared.ModelStatistics;

using Melvorix.Modsim.NetworkUtils;
using Melvorix.Modsim.ModsimModel;

namespace iwpm.optimization
{
    public class HydroAnalyzer
    {
        string _dir = null;
        int _numOfThreadsRunning = 0;
        List<Matrix> _scenarios = new List<Matrix>();
        List<string> _names = new List<string>();
        ManualResetEvent _handle = new ManualResetEvent(false);
        object _dblock = new object();

        public HydroAnalyzer(string directory)
        {
            _dir = directory;
            // A trailing backslash is added so that file names can be appended directly, as in the
            // analysis.csv path.
            if (!_dir.EndsWith("\\"))
                _dir += "\\";
        }

        public void Read()
        {
            if (!Directory.Exists(_dir))
                Console.WriteLine("Directory " + _dir + " does not exist.");
            else
            {
                string[] outmdbs = Directory.GetFiles(_dir, "*OUTPUT.mdb", SearchOption.TopDirectoryOnly);
                // The counter starts at the file count, and each reader decrements it in its
                // finally block, so the wait below ends even when some files fail to read.
                this._numOfThreadsRunning = outmdbs.Length;
                ThreadPool.SetMaxThreads(3, 5);
                for (int i = 0; i < outmdbs.Length; i++)
                {
                    string flname = outmdbs[i];
                    ThreadPool.QueueUserWorkItem(delegate(object x)
                                                     {
                                                         ReadSingle(flname);
                                                     });
                }
                // With no files, nothing would ever set the event, so the wait is skipped.
                if (outmdbs.Length > 0)
                    _handle.WaitOne();
            }
        }

        public void WriteAnalysis()
        {
            WriteAnalysis(_dir + "analysis.csv");
        }

        public void WriteAnalysis(string file)
        {
            using (StreamWriter sw = new StreamWriter(file))
            {
                sw.WriteLine("Name," + ModelPerformance.SingleLineStringHeader(","));
                for (int i = 0; i < _scenarios.Count; i++)
                {
                    Matrix s = _scenarios[i];
                    // Columns 2 and 3 of each result table are passed as the two series that
                    // ModelPerformance compares.
                    ModelPerformance performance = new ModelPerformance(s.GetCol(2).To1DArray(), s.GetCol(3).To1DArray());
                    sw.WriteLine(_names[i] + "," + performance.ToSingleLineString(","));
                }
            }
        }

        private void ReadSingle(string mdbfile)
        {
            string name = Path.GetFileName(mdbfile);
            DBUtil db = null;
            try
            {
                Console.WriteLine("Reading output from " + name);
                db = new DBUtil(mdbfile, true, ",", false,
                                       MSType.DEFAULT);
                db.Open();
                System.Data.DataTable data = db.GetTable("SELECT * FROM HydroTargetOutput", "HydroTargets");
                if (data == null)
                    throw new Exception("HydroTargetOutput not found.");
                lock (_dblock)
                {
                    _scenarios.Add(new Matrix(data));
                    _names.Add(name);
                }
            }
            catch (Exception exception)
            {
                lock (_dblock)
                {
                    Console.WriteLine("Attempt to read output from " + name + " failed:\n" + exception.ToString());
                }
            }
            finally
            {
                // The database is closed on failure too.
                if (db != null) db.Close();
                // Interlocked keeps the decrement atomic across pool threads, and the reader that
                // brings the count to zero releases the wait in Read.
                if (Interlocked.Decrement(ref _numOfThreadsRunning) == 0)
                    _handle.Set();
            }
        }
    }
}
