/*
 * Holds a list of Grand Coulee test-bus wind scenarios and manages it as a whole: it loads the
 * list from a text file with one scenario per line, writes it back the same way, and solves the
 * scenarios one after another. FromFile cleans the raw lines, and FromStrings parses each one,
 * keeping only those that parse. SolveAll logs each scenario's name and solve time to a
 * per-process CSV file. Once any scenario reports an error, ErrorOccurred stays true.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace iwpm.optimization {
  public class GrandCouleeTestBusWindList : List<GrandCouleeTestBusWind>, IScenarioTestable {
    public GrandCouleeTestBusWindList() : base() { }
    public GrandCouleeTestBusWindList(IEnumerable<GrandCouleeTestBusWind> collection) : base(collection) {}

    public bool ErrorOccurred { get { return _error; } }
    private bool _error = false;
    public void SolveAll() {
      int pid = System.Diagnostics.Process.GetCurrentProcess().Id;
      // The log goes next to the running assembly and carries the process id, so child processes
      // started on split lists each write their own log.
      string outfileName = Path.GetDirectoryName(
            Path.GetFullPath(this.GetType().Assembly.Location)) + "\\Scenario_Log_" + pid
            + ".csv";
      using (StreamWriter outfile = new StreamWriter(outfileName)) {
        outfile.WriteLine("Name,Time (min)");
        foreach (IScenarioSolvable scenario in this) {
          scenario.Solve();
          // Once the flag is set it is never cleared, so one failed scenario marks the whole list.
          if (!_error) _error = scenario.ErrorOccurred;
          outfile.WriteLine(scenario.Name + "," + scenario.SolutionTime.TotalMinutes);
          // Flushing after each row keeps the finished rows on disk even if a later scenario
          // crashes the process.
          outfile.Flush();
        }
      }
    }

    public void WriteToFile(string file) {
      try {
        using (StreamWriter stream = new StreamWriter(file)) {
          // Each scenario is written as its string form on its own line, the format that FromFile
          // reads back.
          foreach (IScenarioSolvable scenario in this)
            stream.WriteLine(scenario);
        }
      }
      catch (Exception ex) {
        Console.WriteLine("Failed to write to file: " + ex.ToString());
        throw;
      }
    }

    public static GrandCouleeTestBusWindList FromStrings(string[] s) {
      GrandCouleeTestBusWind[] scenarios = new GrandCouleeTestBusWind[s.Length];
      for (int i = 0; i < s.Length; i++)
        scenarios[i] = GrandCouleeTestBusWind.FromString(s[i]);

      // Lines whose parse gives null are dropped, so the list may hold fewer scenarios than there
      // were input lines.
      return new GrandCouleeTestBusWindList(Array.FindAll(scenarios, scenario => scenario != null));
    }
    public static GrandCouleeTestBusWindList FromFile(string file) {
      return FromFile(file, "\\");
    }
    public static GrandCouleeTestBusWindList FromFile(string file, string commentStart) {
      StreamReader rdr = new StreamReader(file);
      List<string> lines = new List<string>(rdr.ReadToEnd().Split(
          new char[] { '\n' }, StringSplitOptions.RemoveEmptyEntries));
      rdr.Close();
      // Going backwards lets RemoveAt delete lines without skipping the next one; Trim also strips
      // the '\r' left over from splitting CRLF text on '\n'.
      for (int i = lines.Count - 1; i >= 0; i--) {
        lines[i] = lines[i].Trim();
        if (lines[i] == "" || lines[i].StartsWith(commentStart))
          lines.RemoveAt(i);
      }

      return FromStrings(lines.ToArray());
    }
  }
}
