namespace Melvorix.Modsim.ModsimOptimization
{
	using System;
	using System.Linq;

	using Melvorix.Modsim.ModsimModel;
	using ASquared.ModelOptimization;
	using ASquared.SymbolicMath;

	/// <summary>
	/// A Mapper class that readies Grand Coulee input and output for the NN analysis
	/// </summary>
	public class GrandCouleeTDGMapper : ASquared.ModelOptimization.LinearMapper
	{
		#region Private Fields

		/// <summary>
		/// The model that we're getting the data out of.
		/// </summary>
		Melvorix.Modsim.ModsimModel.Model _model;

		/// <summary>
		/// The Grand Coulee Reservoir Node.
		/// </summary>
		Node _gcl;

		/// <summary>
		/// A link corresponding to the Grand Coulee flow over the spillway.
		/// </summary>
		Link _gclSpill;

		/// <summary>
		/// An array of links corresponding to inflows into Grand Coulee.
		/// </summary>
		Link[] _gclInf;

		/// <summary>
		/// A list of outflows from Grand Coulee.
		/// </summary>
		Link[] _gclOut;

		/// <summary>
		/// A list of downstream outflows from Grand Coulee (i.e., the ones that affect tailwater elevation).
		/// </summary>
		Link[] _gclDwnOut;

		/// <summary>
		/// The model flow units equivalent of 1000 CFS (dividing by it gives KCFS).
		/// </summary>
		double _conversionFactor;

		/// <summary>
		/// The name of the variables that we are using for this mapper.
		/// </summary>
		string[] _varNames = new string[] { "FB_Elev", "TW_Elev", "GCL_Inf", "GCL_Out", "GCL_Spill", "GCL_Spill^2" };

		#endregion

		#region Constructor

		/// <summary>
		/// Creates a new GrandCouleeTDGMapper based on the given ModSim model. We assume that the Grand Coulee system
		/// is part of the model. Other parts of the model don't matter, although it does assume that the current solution
		/// is up to date.
		/// </summary>
		/// <param name="model">The Modsim model instance to use to get the data.</param>
		public GrandCouleeTDGMapper(Model model)
		{
			// Store the model.
			_model = model;

			// Collect our information from the model.
			_gcl = model.FindNode("GCL");
			_gclInf = new Link[] { model.FindLink("GCL_Inflow_GCL"), model.FindLink("BNK_GCL") };
			_gclOut = new Link[] { model.FindLink("GCL_Spill"), model.FindLink("GCL_PwrRel"), model.FindLink("GCL_BNK") };
			// Only spill and power release are summed for tailwater; GCL_BNK leaves the reservoir
			// but is left out of the downstream total.
			_gclDwnOut = new Link[] { _gclOut[0], _gclOut[1] };
			// Spill is taken by position, so _gclOut must keep GCL_Spill first and GCL_PwrRel
			// second.
			_gclSpill = _gclOut[0];
			ModsimUnits cfs = new ModsimUnits("cfs");
			// This is 1000 cfs expressed in model flow units, so dividing by it gives kcfs; with
			// cfs model units it is 1000, and 25000 becomes 25.
			_conversionFactor = _model.FlowUnits.ConvertFrom(1000.0, cfs);
		}

		#endregion

		#region Properties

		/// <summary>
		/// Sample index (this is generated through ModSim).
		/// </summary>
		public int SampleIndex
		{
			get { return _model.mInfo.CurrentModelTimeStepIndex; }
		}

		/// <summary>
		/// The name of the variables that we are mapping.
		/// </summary>
		public string[] Variables
		{
			get { return _varNames; }
		}

		/// <summary>
		/// The symbols for this mapper.
		/// </summary>
		public Symbol[] Symbols
		{
			get
			{
				// Numeric totals are divided by ScaleFactor and passed to the elevation functions.
				// Their "q" is then replaced by the matching symbolic sum, which is scaled the
				// same way.
				double outFlow = totalFlow(_gclOut);
				double dwnOutFlow = totalFlow(_gclDwnOut);
				double infFlow = totalFlow(_gclInf);
				// Outflow minus inflow, the same sign order as outSum - infSum below.
				double netFlow = outFlow - infFlow;

				Symbol outSum = totalFlow_Symbols(_gclOut);
				Symbol dwnOutSum = totalFlow_Symbols(_gclDwnOut);
				Symbol infSum = totalFlow_Symbols(_gclInf);

				Symbol fbeS = _gcl.ElevationFunction(netFlow, _model.ScaleFactor, false).Subs("q", (outSum - infSum));
				Symbol twS = _gcl.TailwaterElevationFunction(dwnOutFlow, _model.ScaleFactor, _model.mInfo.MonthIndex).Subs("q", dwnOutSum);
				Symbol infS = infSum / _conversionFactor;
				Symbol outS = outSum / _conversionFactor;
				// Spill is not divided by ScaleFactor, matching the spill entry in Values.
				Symbol spillS = flow_Symbol(_gclSpill) / _conversionFactor;

				// Order must match _varNames and Values, one entry per variable name.
				return new Symbol[] { fbeS, twS, infS, outS, spillS, spillS ^ 2 };
			}
		}

		/// <summary>
		/// The value of each of the variables for the current solved model.
		/// </summary>
		public double[] Values
		{
			get
			{
				// Elevations are read from the last solve rather than computed from flows, so they
				// are only current after the model has solved.
				double fbe = _gcl.mnInfo.avg_elevation;
				double tw = _gcl.mnInfo.tail_elevation;
				double inf = totalFlow(_gclInf) / _conversionFactor;
				double outf = totalFlow(_gclOut) / _conversionFactor;
				double spill = _gclSpill.mlInfo.flow / _conversionFactor;

				return new double[] { fbe, tw, inf, outf, spill, Math.Pow(spill, 2) };
			}
		}

		#endregion

		#region Methods

		/// <summary>
		/// Calculates the total flow in the array of links given. Divides by the model's scale factor before return.
		/// </summary>
		/// <param name="links">The links whose total flow you would like.</param>
		/// <returns>The sum of the flow in each of the links, divided by the model's scale factor.</returns>
		private double totalFlow(Link[] links)
		{
			double flow = 0.0;

			foreach (Link link in links)
				flow += link.mlInfo.flow;

			// An empty array gives 0.
			return flow / _model.ScaleFactor;
		}

		/// <summary>
		/// Returns a new instance of a symbol that represents the flow in the given link.
		/// </summary>
		/// <param name="link">The link to generate the flow symbol for.</param>
		/// <returns>A symbol representing the given link.</returns>
		private Symbol flow_Symbol(Link link)
		{
			// The name depends only on the link number, so the same link gets the same symbol in
			// every sum.
			return new Symbol("q_" + link.number);
		}

		/// <summary>
		/// Returns a symbol that represents the total flow in the links given.
		/// </summary>
		/// <param name="links">The links to make the total flow for.</param>
		/// <returns>A symbol that represents the total flow in the links given.</returns>
		private Symbol totalFlow_Symbols(Link[] links)
		{
			// Expects at least one link; with none, ret is still null when it is divided.
			Symbol ret = null;

			foreach (Link link in links)
            {
				if (ret == null)
					ret = new Symbol("q_" + link.number);
				else
					ret = ret + new Symbol("q_" + link.number);
            }

			return ret / _model.ScaleFactor;
        }

		#endregion
	}
}
