/*
 * Holds GrandCouleeTDG scenarios that are loaded from a text file, solved one after another, and
 * written back out one record per line. FromFile filters the lines and FromStrings parses them.
 * SolveAll logs each solve time and keeps a sticky error flag. WriteToFile writes the line format
 * that a split-off run reads back through FromFile.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.IO;

namespace Melvorix.Modsim.ModsimOptimization
{
    public class GrandCouleeTDGList : List<GrandCouleeTDG>, IScenarioTestable
    {
        /// <summary>
        /// Set once any scenario reports an error and never cleared, so it reflects the whole run
        /// rather than only the last scenario.
        /// </summary>
        private bool _error;

        public bool ErrorOccurred { get { return _error; } }

        #region Constructors: Possible
        public GrandCouleeTDGList()
            : base()
        { }
        public GrandCouleeTDGList(IEnumerable<GrandCouleeTDG> collection)
            : base(collection)
        { }
        #endregion

        public void SolveAll()
        {
            int proc = Process.GetCurrentProcess().Id;
            // The log sits next to the assembly and is named by process ID, so several processes
            // solving parts of one split list each write their own file, e.g.
            // Scenario_Log_4120.csv.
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
                    // Flushing after every scenario keeps the rows of finished scenarios on disk
                    // if a later Solve throws out of the loop.
                    tw.Flush();
                }
            }
        }

        /// <summary>
        /// Writes one line per scenario through ToString; a write failure is printed and rethrown,
        /// so the caller learns of it.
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

        public static GrandCouleeTDGList FromStrings(string[] s)
        {
            GrandCouleeTDG[] stl = new GrandCouleeTDG[s.Length];
            for (int i = 0; i < s.Length; i++)
                stl[i] = GrandCouleeTDG.FromString(s[i]);
            // Entries that FromString returned as null are dropped, so such records shrink the
            // list instead of leaving null slots.
            return new GrandCouleeTDGList(Array.FindAll(stl, scenario => scenario != null));
        }

        public static GrandCouleeTDGList FromFile(string file)
        {
            return FromFile(file, "\\");
        }

        public static GrandCouleeTDGList FromFile(string file, string commentStart)
        {
            StreamReader sr = new StreamReader(file);
            // Splitting on '\n' alone leaves any '\r' at the line ends; the Trim below removes it.
            List<String> allRecords = new List<string>(sr.ReadToEnd().Split(new char[] { '\n' }, StringSplitOptions.RemoveEmptyEntries));
            sr.Close();

            // Walking backwards lets RemoveAt delete a line without shifting the indices still to
            // be visited.
            for (int i = allRecords.Count - 1; i >= 0; i--)
            {
                allRecords[i] = allRecords[i].Trim();
                if (allRecords[i] == "" || allRecords[i].StartsWith(commentStart))
                    allRecords.RemoveAt(i);
            }

            return GrandCouleeTDGList.FromStrings(allRecords.ToArray());
        }

    }
}
