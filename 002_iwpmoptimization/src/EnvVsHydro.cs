/*
 * Extends the hydropower target objective with an environmental penalty. A linear model is
 * evaluated on the current flows, and when its value falls outside the given bounds, a weighted
 * squared distance to the nearest bound is added to the hydro objective. Initialization runs the
 * hydro setup first and then switches on the mask entries for the flows the environmental model
 * uses.
 */
using System;
using System.Collections.Generic;
using ASquared;
using ASquared.SymbolicMath;
using ASquared.ModelOptimization;
using Melvorix.Modsim.ModsimModel;
using Symbol = ASquared.SymbolicMath.Symbol;

namespace iwpm.optimization
{
    public class EnvVsHydro : HydroTargetSeeker, IConditionalGradientSolvableFunction
    {
        private EnvVsHydroInputs _inputs;
        private Model _model;

        public EnvVsHydro(Model model, EnvVsHydroInputs inputs)
            : base(model, inputs.HydropowerWeight)
        {
            _model = model;
            _inputs = inputs;
        }

        /// <summary>
        /// Sets to 1 the mask entry of each variable the environmental model refers to: a name like
        /// q_7 becomes 7 and sets index 6, and names whose remainder is not an integer are skipped.
        /// It only adds ones, so the mask must already exist.
        /// </summary>
        private void SetupMask()
        {
            Matrix current = this.variableMask;
            HashSet<string> v = new HashSet<string>();
            foreach (Symbol symbol in _inputs.EnvironmentalModel.Mapper.Symbols)
            {
                foreach (string s in symbol.Variables())
                    v.Add(s.Replace("q_", ""));
            }

            int count;
            foreach (string s in v)
            {
                if(int.TryParse(s,out count))
                    current[count - 1] = 1.0;
            }
            this.variableMask = current;
        }

        public override void Initialize()
        {
            base.Initialize();
            // Order matters here, because the hydro setup replaces the whole mask and would
            // discard any ones set before it.
            SetupMask();
        }

        public EnvVsHydroInputs Inputs { get { return _inputs; } }

        public override Symbol ObjectiveFunction
        {
            get
            {
                double modelval = _inputs.EnvironmentalModel.EvaluateCurrent(0);
                if (_inputs.EnvironmentalThresholds.IsOutsideBounds(modelval))
                {
                    // it is outside the thresholds, so we need penalty...
                    double DOClimit = _inputs.EnvironmentalThresholds.ClosestBoundedValue(modelval);
                    return base.ObjectiveFunction + (Symbol)_inputs.EnvironmentalWeight*
                           (_inputs.EnvironmentalModel.GetCurrent(0, true) - (Symbol)DOClimit ^ (Symbol)2.0);
                }

                return base.ObjectiveFunction;
            }
        }
    }
}
