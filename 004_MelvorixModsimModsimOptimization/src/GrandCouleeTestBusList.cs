/*
 * Keeps a list of GrandCouleeTestBus scenarios that is read from a text file, solved in order, and
 * saved one record per line. FromFile drops blank and comment lines and hands the rest to
 * FromStrings for parsing. SolveAll solves every scenario, logs each one's minutes, and remembers
 * whether any of them failed. WriteToFile writes the lines that a split-off run reads back.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.IO;

namespace Melvorix.Modsim.ModsimOptimization
{
    public class GrandCouleeTestBusList : List<GrandCouleeTestBus>, IScenarioTestable
    {
        /// <summary>
        /// Sticky across the loop in SolveAll: the first scenario that reports an error sets it,
        /// and later successes do not reset it.
        /// </summary>
        private bool _error;

        public bool ErrorOccurred { get { return _error; } }

        #region Constructors: Possible
        public GrandCouleeTestBusList()
            : base()
        { }
        public GrandCouleeTestBusList(IEnumerable<GrandCouleeTestBus> collection)
            : base(collection)
        { }
        #endregion

        public void SolveAll()
        {
            int proc = Process.GetCurrentProcess().Id;
            // Using the process ID in the log name keeps concurrent child processes, each solving
            // a chunk, from writing to the same file.
            string logfile = Path.GetDirectoryName(Path.GetFullPath(this.GetType().Assembly.Location)) +
                "\\Scenario_Log_" + proc + ".csv";

            using (StreamWriter tw = new StreamWriter(logfile))
            {
                tw.WriteLine("Name,Time (min)");

                foreach (IScenarioSolvable scen in this)
                {
                    scen.Solve();
                    if (!_error)
                        _error = scen.ErrorOccurred;
                    tw.WriteLine(scen.Name + "," + scen.SolutionTime.TotalMinutes.ToString());
                    // Each row is flushed at once so a crash in a later Solve still leaves the
                    // completed timings on disk.
                    tw.Flush();
                }
            }
        }

        /// <summary>
        /// Any write exception is printed to the console and rethrown.
        /// </summary>
        public void WriteToFile(string file)
        {
            try
            {
                using (StreamWriter tw = new StreamWriter(file))
                {
                    foreach (IScenarioSolvable scen in this)
                        tw.WriteLine(scen.ToString());
                }
            }
            catch (Exception e)
            {
                Console.WriteLine("Failed to write to file: " + e.ToString());
                throw;
            }
        }

        public static GrandCouleeTestBusList FromStrings(string[] s)
        {
            GrandCouleeTestBus[] stl = new GrandCouleeTestBus[s.Length];
            for (int i = 0; i < s.Length; i++)
                stl[i] = GrandCouleeTestBus.FromString(s[i]);
            // Null results from FromString are filtered out before the list is built.
            return new GrandCouleeTestBusList(Array.FindAll(stl, scenario => scenario != null));
        }

        public static GrandCouleeTestBusList FromFile(string file)
        {
            // The default comment prefix is a single backslash.
            return FromFile(file, "\\");
        }

        public static GrandCouleeTestBusList FromFile(string file, string commentStart)
        {
            StreamReader sr = new StreamReader(file);
            List<String> allRecords = new List<string>(sr.ReadToEnd().Split(new char[] { '\n' }, StringSplitOptions.RemoveEmptyEntries));
            sr.Close();

            // Iterating from the end keeps RemoveAt from skipping the line that would slide into
            // the removed slot.
            for (int i = allRecords.Count - 1; i >= 0; i--)
            {
                allRecords[i] = allRecords[i].Trim();
                if (allRecords[i] == "" || allRecords[i].StartsWith(commentStart))
                    allRecords.RemoveAt(i);
            }

            return GrandCouleeTestBusList.FromStrings(allRecords.ToArray());
        }

    }
}
