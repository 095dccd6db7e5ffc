/*
 * Builds the objective that the conditional gradient solver minimizes so that a network model
 * meets its hydropower targets. With no iterative hydro technique, or with ModifiedRordan, the
 * objective is the weighted squared energy shortfall from HydroTargetCalculator, plus the routing
 * and spill terms inherited from OptiFunctionBase. Any other technique instead pulls the control
 * link of each hydro unit flow link toward its scaled upper bound and pulls its additional link
 * toward zero. Initialize must run before the objective is read, because it builds the base
 * variables, prepares the model, sets the mask to the target links and derives the routing and
 * spill weights from the hydro weight.
 */
using System;
using ASquared;
using ASquared.SymbolicMath;
using ASquared.ModelOptimization;
using Melvorix.Modsim.ModsimModel;
using Symbol = ASquared.SymbolicMath.Symbol;

namespace iwpm.optimization
{
    /// <summary>
    /// Optimizes a modsim model in order to attempt to meet a user-provided
    /// set of hydro targets.
    /// </summary>
    public class HydroTargetSeeker : OptiFunctionBase, IConditionalGradientSolvableFunction, IHydroDebuggable
    {
        private Model _model;
        private double _weight;
        private double _spillWeight;
        private HydroTargetCalculator _hydroCalc;
        private HydropowerTarget[] _targets;

        /// <summary>
        /// The weight of the hydro penalty. The bigger the number, then the more the solver
        /// will attempt to meet the hydro targets.
        /// </summary>
        public double Weight
        {
            get { return _weight; }
            set { _weight = value; }
        }

        /// <summary>
        /// Sets the targets of the optimizer.
        /// </summary>
        public HydropowerTarget[] Targets
        {
            get { return _targets; }
            set
            {
                _targets = value;
                // A fresh calculator is built so the penalty follows the new targets, but it is
                // not initialized here; only this class's Initialize calls its Initialize.
                _hydroCalc = new HydroTargetCalculator(_model, _targets);
            }
        }

        public Symbol HydroPenaltyFunction
        {
            get
            {
                Symbol targetError = _hydroCalc.TotalSqrEnergyDiff();
                return (Symbol)_weight * targetError;
            }
        }

        public override Symbol ObjectiveFunction
        {
            get
            {
                if (_model.hydro.IterativeTechnique != IterativeSolutionTechnique.None &&
                    _model.hydro.IterativeTechnique != IterativeSolutionTechnique.ModifiedRordan)
                {
                    Symbol fxn2 = (Symbol)0.0;
                    foreach (HydropowerUnit unit in _model.hydro.HydroUnits)
                    {
                        foreach (Link flowlink in unit.FlowLinks)
                        {
                            Link contlink = flowlink.mlInfo.hydroControl;
                            Link rightlink = flowlink.mlInfo.hydroAdditional;

                            // Pulls the control link variable toward its upper bound in solver
                            // units; for example, with hi 5000 and scale factor 100 the term is
                            // weight * (q - 50)^2.
                            fxn2 += (Symbol)_weight*
                                    ((SymbolVariables[contlink.number - 1] - (Symbol)(contlink.mlInfo.hi/_model.ScaleFactor)) ^
                                     (Symbol)2.0);

                            fxn2 += (Symbol)_weight*(SymbolVariables[rightlink.number - 1]^(Symbol)2.0);
                        }
                    }

                    return fxn2;
                }


                Symbol fxn = HydroPenaltyFunction;
                // The full function, made of cost terms for variables outside the penalty plus the
                // penalty itself, is built only for the debug event and is not returned.
                Symbol full = GetModsimObjectiveFunction(fxn.Variables().ToArray()) + fxn;
                WriteDebugFile(full,fxn.Variables().ToArray());
                // Reading RoutingCompatibility and SpillPenaltyFunction updates the multipliers,
                // the stored residuals and the mask, so each read of this property changes state.
                return fxn + (Symbol)(_weight*100)*RoutingCompatibility + SpillPenaltyFunction;
            }
        }

        public HydroTargetCalculator TargetCalculator { get { return _hydroCalc; } set { _hydroCalc = value; } }

        public HydroTargetSeeker(Model model, double weight)
            : base(model)
        {
            _model = model;
            _targets = model.hydro.HydroTargets;
            _hydroCalc = new HydroTargetCalculator(model, _targets);
            this._weight = weight;
        }

        // event...
        public event System.EventHandler<MessageEventArgs> WritingDebug;

        // method that writes the debug file...
        private void WriteDebugFile(Symbol fullfxn, string[] variables)
        {
            var handler = WritingDebug;
            if (handler != null)
            {
                HydroFunctionDebuggerEventArgs args = new HydroFunctionDebuggerEventArgs(_model, fullfxn, variables);
                handler(this, args);
            }
        }

        /// <summary>
        /// Replaces the mask with zeros except for the links tied to targets: the flow links
        /// themselves when there is no iterative technique, and otherwise their control and
        /// additional links. Indexing by number - 1 assumes link numbers follow the order of
        /// Links_All.
        /// </summary>
        private void SetupMask()
        {
            double[] vals = new double[_model.Links_All.Length];
            foreach (HydropowerTarget target in _targets)
            {
                foreach (Link flowlink in target.FlowLinks)
                {
                    if (_model.hydro.IterativeTechnique == IterativeSolutionTechnique.None)
                        vals[flowlink.number - 1] = 1.0;
                    else
                    {
                        vals[flowlink.mlInfo.hydroControl.number - 1] = 1.0;
                        vals[flowlink.mlInfo.hydroAdditional.number - 1] = 1.0;
                    }
                }
            }

            this.variableMask = vals;
        }

        #region Overrides

        public override void Initialize()
        {
            base.Initialize();
            _hydroCalc.Initialize();
            HydroPreparer prepper = new HydroPreparer(_model, _targets, 99999999);
            prepper.Prepare();
            SetupMask();
            // Both weights are set to 100 times the hydro weight, the same factor applied to the
            // routing term in ObjectiveFunction.
            RoutingAlphaParameter = _weight*100.0;
            SpillWeight = _weight*100.0;
        }

        #endregion
    }
}
