/*
 * Links a MODSIM model to a linear optimization mapper for the Grand Coulee reservoir by exposing
 * six variables: forebay elevation, tailwater elevation, total inflow, total outflow, spill and
 * spill squared. Symbols gives each variable as a symbolic expression in the link flow symbols
 * q_<link number>, and Values gives the current numeric results read from the model. Both arrays
 * follow the order of Variables. The constructor looks up the GCL node and its links once, so the
 * model must contain them under those names.
 */
using System;
using Melvorix.Modsim.ModsimModel;
using ASquared.SymbolicMath;

namespace iwpm.optimization
{
    public class GrandCouleeTDGMapper : ASquared.ModelOptimization.LinearMapper
    {
        private Model _model;
        private Node _gcl;
        private Link _gclSpill;
        private Link[] _gclInf;
        private Link[] _gclOut;
        private Link[] _gclDwnOut;
        private double _conversionFactor;
        /// <summary>
        /// Index order here must match the arrays returned by Symbols and Values.
        /// </summary>
        private string[] _varNames = new string[] { "FB_Elev", "TW_Elev", "GCL_Inf", "GCL_Out", "GCL_Spill", "GCL_Spill^2" };

        public GrandCouleeTDGMapper(Model model)
        {
            _model = model;
            _gcl = model.FindNode("GCL");
            _gclInf = new Link[] { model.FindLink("GCL_Inflow_GCL"), model.FindLink("BNK_GCL") };
            _gclOut = new Link[] { model.FindLink("GCL_Spill"), model.FindLink("GCL_PwrRel"), model.FindLink("GCL_BNK") };
            // Downstream outflow is spill plus power release only; GCL_BNK leaves the reservoir
            // but is not counted as flow reaching the tailwater.
            _gclDwnOut = new Link[] { _gclOut[0], _gclOut[1] };
            _gclSpill = _gclOut[0];
            ModsimUnits cfs = new ModsimUnits("cfs");
            // Equals 1000 cfs expressed in model flow units, so dividing a flow by it gives
            // thousands of cfs: with model units in cfs the factor is 1000 and a 25000 cfs release
            // becomes 25.
            _conversionFactor = _model.FlowUnits.ConvertFrom(1000.0, cfs);
        }

        public int SampleIndex
        {
            get
            {
                return _model.mInfo.CurrentModelTimeStepIndex;
            }
        }

        public string[] Variables
        {
            get
            {
                return _varNames;
            }
        }

        public Symbol[] Symbols
        {
            get
            {
                double upFlow = totalFlow(_gclOut);
                double downFlow = totalFlow(_gclDwnOut);
                double inFlow = totalFlow(_gclInf);
                // Net flow out of the reservoir, outflows minus inflows, is the argument used to
                // build the forebay elevation function.
                double dFlow = upFlow - inFlow;

                Symbol sym_upFlow = totalFlow_Symbols(_gclOut);
                Symbol sym_dnFlow = totalFlow_Symbols(_gclDwnOut);
                Symbol sym_inFlow = totalFlow_Symbols(_gclInf);
                Symbol sym_dFlow = sym_upFlow - sym_inFlow;

                // The elevation function is built from the current numeric net flow, then its
                // variable q is replaced with the symbolic net flow so the expression depends on
                // link flow symbols.
                Symbol HA = _gcl.ElevationFunction(dFlow, _model.ScaleFactor, false).Subs("q", sym_dFlow);
                // The tailwater function uses downstream outflow and the current month index, and
                // its q is likewise replaced by the symbolic downstream flow.
                Symbol HT = _gcl.TailwaterElevationFunction(downFlow, _model.ScaleFactor, _model.mInfo.MonthIndex).Subs("q", sym_dnFlow);
                Symbol InFlow = sym_inFlow / (Symbol)_conversionFactor;
                Symbol OutFlow = sym_upFlow / (Symbol)_conversionFactor;
                // Spill uses the raw link symbol without division by ScaleFactor, unlike the
                // totals from totalFlow_Symbols; Values treats spill the same way.
                Symbol Spill = flow_Symbol(_gclSpill) / (Symbol)_conversionFactor;
                Symbol Spill2 = Spill ^ (Symbol)2.0;
                
                return new Symbol[] { HA, HT, InFlow, OutFlow, Spill, Spill2 };
            }
        }

        public double[] Values
        {
            get
            {
                // Elevations are read directly from the node's current results, while flows are
                // converted to thousands of cfs like their symbolic versions.
                double elev = _gcl.mnInfo.avg_elevation;
                double twElev = _gcl.mnInfo.tail_elevation;
                double inFlow = totalFlow(_gclInf) / _conversionFactor;
                double outFlow = totalFlow(_gclOut) / _conversionFactor;
                double spill = _gclSpill.mlInfo.flow / _conversionFactor;
                return new double[]{ elev,      // Forebay elevation at Grand Coulee
                               twElev,          // Tailwater elevation at Grand Coulee
                               inFlow,          // Total inflows (Lake Roosevelt + Banks powerhouse releases)
                               outFlow,         // Total Grand Coulee releases
                               spill,           // Grand Coulee spill
                               Math.Pow(spill,2)
                             };
            }
        }

        private double totalFlow(Link[] links)
        {
            double flow = 0;
            foreach (Link l in links)
                flow += l.mlInfo.flow;

            // Division by ScaleFactor matches the division in totalFlow_Symbols, so numeric and
            // symbolic totals are on the same scale.
            return (flow / _model.ScaleFactor); // link's flow is already scaled by model time step to be frequency adjusted based on model time step
        }

        private Symbol flow_Symbol(Link link)
        {
            return new Symbol("q_" + link.number);
        }

        private Symbol totalFlow_Symbols(Link[] links)
        {
            // The sum starts from the first link symbol, so links numbered 5 and 7 give (q_5 +
            // q_7) / ScaleFactor.
            Symbol flow = null;
            foreach (Link l in links)
            {
                if (flow == null)
                    flow = new Symbol("q_" + l.number);
                else
                    flow += new Symbol("q_" + l.number);
            }
            return flow / (Symbol)_model.ScaleFactor;
        }
    }
}
