namespace Melvorix.Modsim.ModsimOptimization
{
	/// <summary>
	/// The different options available to the ModsimOptimizationTester
	/// </summary>
	public enum ModsimOptimizationTestOption
	{
		HydroScenario,
		GrandCouleeTDG,
		GrandCouleeTestBus,
		GrandCouleeTestBusWind,
		/// <summary>
		/// Undefined is last, so adding members before it changes its numeric value.
		/// </summary>
		Undefined
	}
}
