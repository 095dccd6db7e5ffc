/*
 * Holds GrandCouleeTestBus scenarios, with the same solve, save and load behavior as the TDG list.
 * SolveAll runs each scenario's Solve in order. It logs the name and minutes taken for each
 * scenario to Scenario_Log_<process id>.csv in the assembly folder, and raises ErrorOccurred when
 * any scenario reports an error. FromFile strips blank and comment lines and hands the remaining
 * lines to FromStrings for parsing.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace iwpm.optimization
{
    public class GrandCouleeTestBusList : List<GrandCouleeTestBus>, IScenarioTestable
    {
        /// <summary>
        /// Sticky error flag: set by SolveAll when any scenario fails, never cleared afterwards.
        /// </summary>
        private bool _error = false;

        public bool ErrorOccurred
        {
            get
            {
                return _error;
            }
        }

        public GrandCouleeTestBusList()
            : base() { }

        public GrandCouleeTestBusList(IEnumerable<GrandCouleeTestBus> collection)
            : base(collection) { }

        public void SolveAll()
        {
            int pId = Process.GetCurrentProcess().Id;
            // A per-process file name keeps concurrent runs in one folder from writing to the same
            // log.
            string path = Path.GetDirectoryName(Path.GetFullPath(GetType().Assembly.Location)) + "\\" + "Scenario_Log_" + pId + ".csv";

            using (StreamWriter sw = new StreamWriter(path))
            {
                sw.WriteLine("Name,Time (min)");
                // Scenarios are solved through IScenarioSolvable, which supplies Solve,
                // ErrorOccurred, Name and SolutionTime.
                foreach (IScenarioSolvable s in this)
                {
                    s.Solve();

                    // The check keeps an earlier failure from being overwritten by a later
                    // scenario's false value.
                    if (!_error)
                        _error = s.ErrorOccurred;

                    sw.WriteLine(s.Name + "," + s.SolutionTime.TotalMinutes.ToString());
                    // Rows are flushed one by one, so the log keeps completed scenarios if a later
                    // Solve throws.
                    sw.Flush();
                }
            }
        }

        /// <summary>
        /// Writes one scenario per line with ToString. Any exception is printed to the console and
        /// rethrown.
        /// </summary>
        public void WriteToFile(string file)
        {
            try
            {
                using (StreamWriter sw = new StreamWriter(file))
                {
                    foreach (GrandCouleeTestBus sc in this)
                        sw.WriteLine(sc.ToString());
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
            GrandCouleeTestBus[] sc = new GrandCouleeTestBus[s.Length];
            for (int i = 0; i < s.Length; i++)
                sc[i] = GrandCouleeTestBus.FromString(s[i]);

            // Entries that GrandCouleeTestBus.FromString returned as null are filtered out.
            return new GrandCouleeTestBusList(Array.FindAll(sc, scenario => scenario != null));
        }

        public static GrandCouleeTestBusList FromFile(string file)
        {
            // The string literal is one backslash, which marks comment lines by default.
            return GrandCouleeTestBusList.FromFile(file, "\\");
        }

        public static GrandCouleeTestBusList FromFile(string file, string commentStart)
        {
            StreamReader sr = new StreamReader(file);
            // Lines end at '\n', and any '\r' from CRLF endings is removed by the Trim in the
            // loop.
            List<string> strs = new List<string>(sr.ReadToEnd().Split(new char[] { '\n' }, StringSplitOptions.RemoveEmptyEntries));
            sr.Close();
            // The loop runs from the end so that removing a line does not skip the next one; lines
            // that are empty after trimming are dropped as well as comment lines.
            for (int i = strs.Count - 1; i >= 0; i--)
            {
                strs[i] = strs[i].Trim();
                if (strs[i] == "" || strs[i].StartsWith(commentStart))
                    strs.RemoveAt(i);
            }

            return FromStrings(strs.ToArray());
        }
    }
}
