/*
 * Holds GrandCouleeTDG scenarios and handles their batch solving, text output and loading.
 * SolveAll solves each scenario in list order, writes its name and solve time in minutes to a
 * per-process CSV log beside the assembly, and sets ErrorOccurred if any scenario reports an
 * error. FromFile reads a text file, drops blank and comment lines, and passes the rest to
 * FromStrings, which parses one scenario per line. WriteToFile writes one line per scenario.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace iwpm.optimization
{
    public class GrandCouleeTDGList : List<GrandCouleeTDG>, IScenarioTestable
    {
        /// <summary>
        /// Once any solved scenario reports an error this flag stays true; SolveAll never resets
        /// it.
        /// </summary>
        private bool _error = false;

        public bool ErrorOccurred
        {
            get
            {
                return _error;
            }
        }

        public GrandCouleeTDGList()
            : base() { }

        public GrandCouleeTDGList(IEnumerable<GrandCouleeTDG> collection)
            : base(collection) { }

        public void SolveAll()
        {
            int pId = Process.GetCurrentProcess().Id;
            // The process id in the log name lets several processes run from the same folder
            // without overwriting each other's logs, e.g. process 4120 writes
            // Scenario_Log_4120.csv.
            string path = Path.GetDirectoryName(Path.GetFullPath(GetType().Assembly.Location)) + "\\" + "Scenario_Log_" + pId + ".csv";

            using (StreamWriter sw = new StreamWriter(path))
            {
                sw.WriteLine("Name,Time (min)");
                // Each element is used through IScenarioSolvable, so solving and logging go
                // through that interface rather than GrandCouleeTDG members.
                foreach (IScenarioSolvable s in this)
                {
                    s.Solve();

                    // Only a false flag is overwritten, so a later successful scenario cannot
                    // clear an earlier error.
                    if (!_error)
                        _error = s.ErrorOccurred;

                    sw.WriteLine(s.Name + "," + s.SolutionTime.TotalMinutes.ToString());
                    // Flushing after each row puts finished scenarios in the log even if a later
                    // Solve throws.
                    sw.Flush();
                }
            }
        }

        /// <summary>
        /// Writes one line per scenario with ToString. Failures are printed to the console and
        /// rethrown.
        /// </summary>
        public void WriteToFile(string file)
        {
            try
            {
                using (StreamWriter sw = new StreamWriter(file))
                {
                    foreach (GrandCouleeTDG sc in this)
                        sw.WriteLine(sc.ToString());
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
            GrandCouleeTDG[] sc = new GrandCouleeTDG[s.Length];
            for (int i = 0; i < s.Length; i++)
                sc[i] = GrandCouleeTDG.FromString(s[i]);

            // Lines for which FromString returned null are dropped, so the list can be shorter
            // than the input array.
            return new GrandCouleeTDGList(Array.FindAll(sc, scenario => scenario != null));
        }

        public static GrandCouleeTDGList FromFile(string file)
        {
            // The default comment marker is a single backslash character.
            return GrandCouleeTDGList.FromFile(file, "\\");
        }

        public static GrandCouleeTDGList FromFile(string file, string commentStart)
        {
            StreamReader sr = new StreamReader(file);
            // Splitting on '\n' alone leaves a trailing '\r' on CRLF lines; the Trim below removes
            // it.
            List<string> strs = new List<string>(sr.ReadToEnd().Split(new char[] { '\n' }, StringSplitOptions.RemoveEmptyEntries));
            sr.Close();
            // Walking backwards keeps RemoveAt from shifting lines not yet visited;
            // whitespace-only lines become empty after Trim and are removed too.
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
