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
		/// <param name="args">The location of the tabbed summary of the ModSim analysis. Its directory is analyzed.</param>
		public static void Main(string[] args)
		{
			// The argument is replaced by the directory of the given file. A missing directory
			// does nothing, and no argument at all throws.
			if (Directory.Exists((args[0] = Path.GetDirectoryName(Path.GetFullPath(args[0])))))
			{
				HydroAnalyzer anal = new HydroAnalyzer(args[0]);
				anal.Read();
				anal.WriteAnalysis();
			}
		}
	}
}
