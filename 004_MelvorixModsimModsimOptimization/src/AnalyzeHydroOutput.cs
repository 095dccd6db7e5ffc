namespace Melvorix.Modsim.ModsimOptimization
{
	using System.Linq;
	using System.IO;

	/// <summary>
	/// Generates data coefficients for use in ModSim hydro analysis from ModSim hydro analysis outputs.
	/// </summary>
	public class AnalyzeHydroOutput
	{
		/// <summary>
		/// Takes the output file from the HydroScenario program and analyzes it to get the coefficients out of it.
		/// </summary>
		/// <param name="args">The folder of the ModSim analysis outputs, or the location of a file in it, whose directory is then analyzed.</param>
		public static void Main(string[] args)
		{
			if (args.Length == 0)
			{
				System.Console.WriteLine("Usage: AnalyzeHydroOutput <output folder, or a file in it>");
				return;
			}
			// A folder is taken by its full path; any other argument is replaced by the directory of the
			// given file. A missing directory does nothing.
			if (Directory.Exists((args[0] = Directory.Exists(args[0]) ? Path.GetFullPath(args[0]) : Path.GetDirectoryName(Path.GetFullPath(args[0])))))
			{
				HydroAnalyzer analyzer = new HydroAnalyzer(args[0]);
				analyzer.Read();
				analyzer.WriteAnalysis();
			}
		}
	}
}
