/*
 * Supplies inputs and helpers for hydropower optimization runs. HydroFunctionDebuggerEventArgs
 * turns a symbolic function into a debug message line in which the unnamed variables are fixed at
 * zero. TwoBusSystemInputs bundles the left and right target sets with their power deviation
 * series, the objective weight and the power-flow limit. HydroPreparer gathers the hydropower
 * units and gives their zero-cost flow links a starting cost.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melvorix.Modsim.ModsimModel;
using ASquared.SymbolicMath;

namespace iwpm.optimization
{
    /// <summary>
    /// Event args carrying a function used within MODSIM hydropower classes.
    /// </summary>
    public class HydroFunctionDebuggerEventArgs : MessageEventArgs
    {
        /// <summary>
        /// The function is kept whole here; only Message uses the reduced form produced by
        /// FxnOfVariables.
        /// </summary>
        Symbol _fxn;
        public Symbol Fxn { get { return _fxn; } }
        public readonly string headers;

        /// <summary>
        /// Message is one debug line: the period's date, the iteration, the named variables and the
        /// function of those variables; headers names these columns.
        /// </summary>
        public HydroFunctionDebuggerEventArgs(Model model, Symbol function, string[] variables)
        {
            _fxn = function;
            headers = "Date,Iteration,Variables,Function";
            // The variables are joined with spaces so they stay inside one comma-separated column,
            // matching the four names in headers.
            Message = model.mInfo.CurrentBegOfPeriodDate + "," + model.mInfo.Iteration + "," + string.Join(" ", variables) + "," + FxnOfVariables(variables).ToString();
        }

        /// <summary>
        /// Substitutes zero for every variable of the function that is not named. For example, with
        /// variables x, y and z and the names ["x"], y and z become 0 and the result depends on x
        /// alone. Names that do not occur in the function are ignored.
        /// </summary>
        public Symbol FxnOfVariables(string[] variables)
        {
            List<string> vars = _fxn.Variables();
            foreach (string var in variables)
                if (vars.Contains(var)) vars.Remove(var);

            string[] var_values = vars.ToArray();
            double[] vals = Array.ConvertAll(var_values, element => { return 0.0; });
            return _fxn.Subs(var_values, vals);
        }
    }

    public class TwoBusSystemInputs
    {
        public HydropowerTarget[] LeftTargets;
        public HydropowerTarget[] RightTargets;
        public TimeSeries LeftPowerDeviations;
        public TimeSeries RightPowerDeviations;
        /// <summary>
        /// HydroObjectiveWeight and MaximumPowerFlow are stored exactly as passed, with no range
        /// check in either constructor.
        /// </summary>
        public double HydroObjectiveWeight;
        public double MaximumPowerFlow;

        Model _model;
        /// <summary>
        /// Reads each deviation series from its file through HydroTargetUpdater.ReadPowerFile. The
        /// other constructor takes series that are already loaded.
        /// </summary>
        public TwoBusSystemInputs(Model model, HydropowerTarget[] left, HydropowerTarget[] right,  string leftPowerDevsFile, string rightPowerDevsFile, double hydroWeight, double maxPowerFlow)
        {
            _model = model;
            LeftTargets = left;
            RightTargets = right;
            LeftPowerDeviations = HydroTargetUpdater.ReadPowerFile(leftPowerDevsFile, model);
            RightPowerDeviations = HydroTargetUpdater.ReadPowerFile(rightPowerDevsFile, model);
            HydroObjectiveWeight = hydroWeight;
            MaximumPowerFlow = maxPowerFlow;
        }

        public TwoBusSystemInputs(Model model, HydropowerTarget[] left, HydropowerTarget[] right, TimeSeries leftPowerDevs, TimeSeries rightPowerDevs, double hydroWeight, double maxPowerFlow)
        {
            _model = model;
            LeftTargets = left;
            RightTargets = right;
            LeftPowerDeviations = leftPowerDevs;
            RightPowerDeviations = rightPowerDevs;
            HydroObjectiveWeight = hydroWeight;
            MaximumPowerFlow = maxPowerFlow;
        }
    }

    public class HydroPreparer
    {
        Model _model;
        HydropowerUnit[] _units;
        /// <summary>
        /// This cost is given to flow links that still have a cost of 0 when Prepare runs.
        /// </summary>
        long _cost;

        public HydroPreparer(Model model, HydropowerUnit[] units, long initialcost)
        {
            _model = model;
            _units = units;
            _cost = initialcost;
        }

        public HydroPreparer(Model model, HydropowerTarget[] targets, long initialcost)
        {
            _model = model;
            // A unit shared by several targets is added only once, in the order it is first met.
            var unitList = new System.Collections.Generic.List<HydropowerUnit>(targets.Length);
            foreach (var target in targets)
            {
                var units = target.HydroUnits;
                foreach (var unit in units) if (!unitList.Contains(unit)) unitList.Add(unit);
            }
            _units = unitList.ToArray();
            _cost = initialcost;
        }

        public void Prepare()
        {
            foreach (HydropowerUnit unit in _units)
            {
                // Only links with a cost of 0 change, and links with any other cost keep it. A
                // second call therefore changes nothing more, unless the starting cost is itself
                // 0.
                foreach (Link link in unit.FlowLinks)
                {
                    if (link.mlInfo.cost == 0)
                        link.mlInfo.cost = _cost;
                }
            }
        }
    }
}
