namespace Melvorix.Modsim.ModsimOptimization
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.IO;

	/// <summary>
	/// A simple list of GrandCouleeTestBusWind instances
	/// </summary>
	public class GrandCouleeTestBusWindList : List<GrandCouleeTestBusWind>, IScenarioTestable
	{
		#region Fields

		/// <summary>
		/// Whether an error has occurred in this scenario at any point.
		/// </summary>
		bool _error = false;

		#endregion

		#region Properties

		/// <summary>
		/// Determines whether an error occurred in any part of the testing procedure.
		/// </summary>
		public bool ErrorOccurred
		{
			get { return _error; }
		}
		#endregion

		#region Constructors

		/// <summary>
		/// Create a new GrandCouleeTestBusWindList
		/// </summary>
		public GrandCouleeTestBusWindList() : base() { }

		/// <summary>
		/// Creates a new GrandCouleeTestBusWindList given a collection of GrandCouleeTestBusWinds
		/// </summary>
		public GrandCouleeTestBusWindList(IEnumerable<GrandCouleeTestBusWind> collection) : base(collection) { }
		#endregion

		#region Methods

		/// <summary>
		/// Solves the scenario for this list
		/// </summary>
		public void SolveAll()
		{
			// Create a log file for this process, so that we may get a reading on the time it takes
			// to solve each scenario.
			int processID = System.Diagnostics.Process.GetCurrentProcess().Id;
			// The process id in the name keeps parallel runs from sharing a log, e.g.
			// Scenario_Log_4321.csv beside the assembly.
			string logPath = Path.GetDirectoryName(Path.GetFullPath(this.GetType().Assembly.Location)) + "\\Scenario_Log_" + processID + ".csv";

			using (StreamWriter logFile = new StreamWriter(logPath))
			{
				logFile.WriteLine("Name,Time (min)");

				// Each element is cast to IScenarioSolvable as the loop walks it.
				foreach (IScenarioSolvable scenario in this)
				{
					// Scenarios run in list order. _error latches, so a later success never clears an
					// earlier error.
					scenario.Solve();

					// Check whether an error has occurred before anywhere.
					if (!_error)
						_error = scenario.ErrorOccurred;

					// Write the solution time in the file
					logFile.WriteLine(scenario.Name + "," + scenario.SolutionTime.TotalMinutes.ToString());
					// Flushing per scenario keeps finished times on disk if a later solve never
					// returns.
					logFile.Flush();
				}
			}
		}

		/// <summary>
		/// Writes the gct file to the given file
		/// </summary>
		public void WriteToFile(string file)
		{
			// Write failures are printed and passed on to the caller.
			try
			{
				using (StreamWriter writer = new StreamWriter(file))
				{
					foreach (GrandCouleeTestBusWind gct in this)
						writer.WriteLine(gct.ToString());
				}
			}
			catch (Exception ex)
			{
				Console.WriteLine("Failed to write to file: " + ex.ToString());
				throw;
			}
		}

		#endregion

		#region Static Methods

		/// <summary>
		/// Creates a new list of the elements of the given array of strings; lines that do not parse are dropped.
		/// </summary>
		public static GrandCouleeTestBusWindList FromStrings(string[] s)
		{
			GrandCouleeTestBusWind[] gct = new GrandCouleeTestBusWind[s.Length];

			for (int i = 0; i < s.Length; i++)
				gct[i] = GrandCouleeTestBusWind.FromString(s[i]);

			return new GrandCouleeTestBusWindList(Array.FindAll(gct, scenario => scenario != null));
		}

		/// <summary>
		/// Creates a new list that contains all of the elements described in a csv file.
		/// </summary>
		public static GrandCouleeTestBusWindList FromFile(string file)
		{
			// The default comment prefix is a single backslash.
			return GrandCouleeTestBusWindList.FromFile(file, @"\");
		}

		/// <summary>
		/// Creates a new list that contains all of the elements described in a csv file.
		/// </summary>
		public static GrandCouleeTestBusWindList FromFile(string file, string commentStart)
		{
			StreamReader reader = new StreamReader(file);
			// Splitting on '\n' alone leaves '\r' from Windows line endings; the Trim below
			// removes it.
			List<string> contents = new List<string>(reader.ReadToEnd().Split(new char[] { '\n' }, StringSplitOptions.RemoveEmptyEntries));
			reader.Close();

			// Walking backwards lets RemoveAt drop lines without skipping the one that moves into
			// the freed index.
			for (int i = contents.Count - 1; i >= 0; i--)
			{
				contents[i] = contents[i].Trim();
				// A comment counts only when it starts the trimmed line.
				if (contents[i] == "" || contents[i].StartsWith(commentStart))
					contents.RemoveAt(i);
			}

			return GrandCouleeTestBusWindList.FromStrings(contents.ToArray());
		}
		#endregion

	}
}
