/*
 * Reads hydropower scenarios from a text file, one per line, writes them back under a header line,
 * and solves them in order while recording whether any scenario failed. The two interfaces
 * describe a single solvable scenario and a list of scenarios that can all be solved and saved.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;

using ASquared.ModelOptimization;
using ASquared;
using ASquared.SymbolicMath;
using Melvorix.Modsim.ModsimModel;

namespace iwpm.optimization
{
    public class HydroScenarioList : List<HydroScenario>, IScenarioTestable
    {
        private bool _error = false;
        public bool ErrorOccurred { get { return _error; } }

        public HydroScenarioList() { }
        public HydroScenarioList(List<HydroScenario> list) : base(list) { }

        #region Manage Reading HydroScenarioLists From File
        /// <summary>
        /// Skips blank lines, header lines starting with Scenario_Name and lines starting with a
        /// backslash; lines that HydroScenario.FromString turns into null are dropped.
        /// </summary>
        private static HydroScenarioList _getScenarios(StreamReader sr)
        {
            HydroScenarioList scenarios = new HydroScenarioList();
            while (!sr.EndOfStream)
            {
                string line = sr.ReadLine();
                line = line.Trim();
                if (line.Equals("") || line.StartsWith("Scenario_Name") || line.StartsWith(@"\")) continue;
                else
                {
                    HydroScenario scen = HydroScenario.FromString(line);
                    if (scen != null) scenarios.Add(scen);
                }
            }
            return scenarios;
        }
        /// <summary>
        /// Any error is printed and turned into a null result, so callers must check for null
        /// instead of catching.
        /// </summary>
        public static HydroScenarioList FromFile(string file)
        {
            try
            {
                List<HydroScenario> scenarios = new List<HydroScenario>();
                StreamReader sr = new StreamReader(file);
                scenarios = _getScenarios(sr);
                sr.Close();
                return new HydroScenarioList(scenarios);
            }
            catch (Exception e)
            {
                Console.WriteLine("Error occurred getting HydroScenarioList from file: \n" + e.ToString());
                return null;
            }
        }

        public void WriteToFile(string file)
        {
            try
            {
                using (System.IO.StreamWriter sw = new System.IO.StreamWriter(file))
                {
                    sw.Write(ToString());
                    sw.Flush();
                }
            }
            catch( Exception e)
            {
                Console.WriteLine("Failed to write hydropower scenarios list to file.\n" + e.ToString());
                // Unlike FromFile, the exception is passed on after printing.
                throw;
            }
        }
        #endregion

        public override string ToString()
        {
            // The header line comes first, then one line per scenario; an empty list gives the
            // header followed by a single newline.
            return HydroScenario.Headers + "\n" + String.Join("\n", Array.ConvertAll<HydroScenario, string>(this.ToArray(), delegate(HydroScenario scen) { return scen.ToString(); }));
        }

        public void SolveAll() { SolveAll(false); }
        public void SolveAll(bool writeLogs)
        {
            foreach (HydroScenario scenario in this)
            {
                if (writeLogs)
                {
                    // Log and debug files go beside the model file, so a model at dir\river.xy
                    // gets dir\river_log.csv and dir\river_debug.csv.
                    string newFileBase = Path.GetDirectoryName(Path.GetFullPath(scenario.ModelFilePath)) + "\\" + Path.GetFileNameWithoutExtension(scenario.ModelFilePath);
                    scenario.LogFilePath = newFileBase + "_log.csv";
                    scenario.DebugFilePath = newFileBase + "_debug.csv";
                }
                scenario.Solve();
                // Once set, the flag stays true for the rest of this call and for later SolveAll
                // calls.
                if (!_error) _error = scenario.ErrorOccurred;
            }
        }
    }

    public interface IScenarioSolvable
    {
        void Solve();
        bool ErrorOccurred { get; }
        TimeSpan SolutionTime { get; }
        string Name { get; }
    }
    public interface IScenarioTestable : IList
    {
        void SolveAll();
        bool ErrorOccurred { get; }
        void WriteToFile(string file);
    }
}
