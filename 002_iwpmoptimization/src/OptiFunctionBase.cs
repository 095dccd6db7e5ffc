/*
 * Exposes a network model's links as the decision variables of a symbolic optimization problem and
 * supplies shared penalty terms for subclasses. Each link becomes a variable named q_ followed by
 * its number. Its values, costs and bounds are read from the link data, divided by the model's
 * scale factor, and written back multiplied by it. Subclasses set or override ObjectiveFunction,
 * usually combining their own terms with the spill penalty and with a routing term that ties
 * paired link flows together through augmented Lagrangian multipliers. Initialize must run before
 * any variable, bound, mask or penalty is used, since it builds all of them from Links_All.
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
    /// <summary>
    /// Holds the inputs of the trade-off between environmental and hydropower goals; they are set
    /// once in the constructor and are read-only afterward.
    /// </summary>
    public class EnvVsHydroInputs
    {
        double _envWeight;
        double _hydroWeight;
        Bounds _threshholds;
        LinearModeler _envModel;

        public EnvVsHydroInputs(LinearModeler environmentalModel, Bounds threshholds, double environmentalWeight,
                                double hydroweight)
        {
            _envWeight = environmentalWeight;
            _hydroWeight = hydroweight;
            _threshholds = threshholds;
            _envModel = environmentalModel;
        }

        public double HydropowerWeight { get { return _hydroWeight; } }
        public double EnvironmentalWeight { get { return _envWeight; } }
        public Bounds EnvironmentalThresholds { get { return _threshholds; } }
        public LinearModeler EnvironmentalModel { get { return _envModel; } }
    }
    public class OptiFunctionBase : IConditionalGradientSolvableFunction
    {
        private Model _model;
        private double _scaleFactor;
        private Link[] _spillLinks;
        private Matrix _spillConstraint;
        private LagrangeMultiplierMatrix _mu;
        private Link[] _routingLinks;
        private Link[] _routingLinks_Art;
        private Matrix _routingConstraint;
        private LagrangeMultiplierMatrix _lambda;

        /// <summary>
        /// Link costs as a vector. The setter clamps each value to plus or minus 999999999 and
        /// rounds it with Convert.ToInt64, which rounds halves to even, so 12.5 becomes 12 and 13.5
        /// becomes 14.
        /// </summary>
        public Matrix costs
        {
            get
            {
                int length = _links.Length;
                double[] numArray = new double[length];
                for (int index = 0; index < length; ++index)
                    numArray[index] = this._links[index].mlInfo.cost;
                return numArray;
            }
            set
            {
                double[] numArray = value;
                int length = numArray.Length;
                for (int index = 0; index < length; ++index)
                {
                    if (numArray[index] > 999999999.0)
                        this._links[index].mlInfo.cost = 999999999L;
                    else if (numArray[index] < -999999999.0)
                        this._links[index].mlInfo.cost = -999999999L;
                    else
                        this._links[index].mlInfo.cost = Convert.ToInt64(numArray[index]);
                }
            }
        }

        /// <summary>
        /// Current link flows in solver units, that is, each flow divided by the scale factor.
        /// </summary>
        public Matrix decisions
        {
            get
            {
                int length = _links.Length;
                double[] numArray = new double[length];
                for (int index = 0; index < length; ++index)
                    numArray[index] = this._links[index].mlInfo.flow / this._scaleFactor;
                return new Matrix(numArray);
            }
            set
            {
                // A null vector leaves every flow unchanged.
                if (value == null)
                    return;
                for (int index = 0; index < _links.Length; ++index)
                {
                    // For example, with scale factor 100, a value of 1.237 gives 123.7, which is
                    // clamped to the link's lo and hi or else truncated to 123.
                    double num = value[index] * _scaleFactor;
                    if (num > this._links[index].mlInfo.hi)
                        this._links[index].mlInfo.flow = this._links[index].mlInfo.hi;
                    else if (num < this._links[index].mlInfo.lo)
                        this._links[index].mlInfo.flow = this._links[index].mlInfo.lo;
                    else
                        this._links[index].mlInfo.flow = (long)num;
                }
                // This runs only after every link has been written, so the hydro update sees the
                // complete new set of flows.
                this._model.hydro.Update();
            }
        }

        /// <summary>
        /// A mask with one entry per variable: Initialize sets every entry to 1, subclasses narrow
        /// it, and the penalty properties switch their variables back on.
        /// </summary>
        public Matrix variableMask { get { return this._mask; } set { this._mask = value; } }

        public Matrix lower
        {
            get
            {
                int length = this._links.Length;
                double[] numArray = new double[length];
                for (int index = 0; index < length; ++index)
                    numArray[index] = this._links[index].mlInfo.lo / this._scaleFactor;
                return new Matrix(numArray);
            }
        }

        public Matrix upper
        {
            get
            {
                int length = this._links.Length;
                double[] numArray = new double[length];
                for (int index = 0; index < length; ++index)
                    numArray[index] = this._links[index].mlInfo.hi / this._scaleFactor;
                return new Matrix(numArray);
            }
        }

        public string[] variables { get { return _vars; } }

        public Symbol[] SymbolVariables { get { return _symbolVars; } }

        /// <summary>
        /// _links, _vars, _symbolVars and _mask share one index order, so position i holds link
        /// _links[i] and the variable q_ plus that link's number.
        /// </summary>
        private Link[] _links = null;
        private string[] _vars = null;
        private Symbol[] _symbolVars = null;
        private Symbol _fxn = null;
        private Matrix _mask = null;
        private double _spillWeight = 1e12;

        public double SpillWeight { get { return _spillWeight; } set { _spillWeight = value; } }

        /// <summary>
        /// A weighted sum of squares over every spill link attached to any link, and reading it
        /// also sets those variables to 1 in the mask. A spill link listed under several links
        /// contributes once per listing.
        /// </summary>
        public Symbol SpillPenaltyFunction
        {
            get
            {
                Symbol expr = (Symbol)0.0;
                foreach (Link link in _links)
                {
                    if (link.mlInfo.hydroSpillLinks != null)
                        for (int i = 0; i < link.mlInfo.hydroSpillLinks.Length; i++)
                        {
                            Link spilllink = link.mlInfo.hydroSpillLinks[i];
                            expr += _symbolVars[spilllink.number - 1] ^ (Symbol)2.0;
                            this.variableMask[spilllink.number - 1] = 1;
                        }
                }

                return (Symbol)_spillWeight * expr;
            }
        }

        /// <summary>
        /// Passes through to the multiplier object, so it only works after Initialize has created
        /// that object.
        /// </summary>
        public double RoutingAlphaParameter
        {
            get { return _lambda.Alpha; }
            set { _lambda.Alpha = value; }
        }

        /// <summary>
        /// For each routing pair, g is the artificial link variable minus the first lag factor
        /// times the routing link's current flow, which is a number rather than a variable; a lag
        /// factor of 0.5 and a flow of 200 give g = q - 100. The multiplier update first receives
        /// the model iteration and the residuals stored by the previous read, and the residuals are
        /// then refreshed from the current flows.
        /// </summary>
        public Symbol RoutingCompatibility
        {
            get
            {
                Symbol expr = (Symbol)0.0;
                _lambda.Update(_model.mInfo.Iteration, _routingConstraint);
                for (int i = 0; i < _routingLinks.Length; i++)
                {
                    Link l = _routingLinks[i];
                    Link artl = _routingLinks_Art[i];
                    Symbol g = _symbolVars[artl.number - 1] - (Symbol)(l.m.lagfactors[0] * l.mlInfo.flow);
                    if (_lambda.UseAugmented)
                        expr += (Symbol)_lambda[i] * g + (Symbol)(_lambda.Alpha / 2.0) * (g ^ (Symbol)2.0);
                    else
                        expr += (Symbol)_lambda[i] * g;
                    this._mask[artl.number - 1] = 1;
                    _routingConstraint[i] = artl.mlInfo.flow - l.m.lagfactors[0] * l.mlInfo.flow;
                }
                return expr;
            }
        }

        /// <summary>
        /// Use ObjectiveFunction to specify the function that should be optimized.
        /// </summary>
        public virtual Symbol ObjectiveFunction
        {
            get
            {
                if (_fxn == null)
                    throw new NotImplementedException(
                        "Need to set or override the objective function of the OptiFunctionBase class.");
                return _fxn;
            }
            set { _fxn = value; }
        }

        public bool IsConverged
        {
            // Convergence is the model's own hydro convergence flag, so setting it here changes
            // the model.
            get { return _model.mInfo.convgHydro; }
            set { _model.mInfo.convgHydro = value; }
        }

        public Matrix ConstraintMatrix
        {
            get { return null; }
        }

        public Matrix ConstraintRhs
        {
            get { return null; }
        }

        public VariableType[] VariableTypes
        {
            get { return null; }
        }

        public ConstraintType[] ConstraintTypes
        {
            get { return null; }
        }


        public OptiFunctionBase(Model model)
        {
            _model = model;
            _scaleFactor = model.ScaleFactor;
        }

        public virtual void Initialize()
        {
            _links = _model.Links_All;
            _vars = new string[_links.Length];
            _symbolVars = new Symbol[_links.Length];
            for (int i = 0; i < _links.Length; i++)
            {
                _vars[i] = "q_" + _links[i].number;
                _symbolVars[i] = (Symbol)_vars[i];
            }

            // Every variable starts enabled, and subclasses narrow the mask afterward.
            _mask = new Matrix(_links.Length, 1.0);

            List<Link> toUs = new List<Link>();
            List<Link> routs = new List<Link>();
            for (int i = 0; i < _links.Length; i++)
            {
                // Links with a loss_coef of 1 or more count as routing links. Each is paired with
                // every non-artificial outflow link of the node it leads to, so one link can form
                // several pairs.
                if (_links[i].m.loss_coef >= 1.0)
                {
                    LinkList outs = _links[i].to.OutflowLinks;
                    while (outs != null)
                    {
                        if (!outs.link.mlInfo.isArtificial)
                        {
                            toUs.Add(_links[i]);
                            routs.Add(outs.link);
                        }
                        outs = outs.next;
                    }
                }
            }

            _routingLinks = toUs.ToArray();
            _routingLinks_Art = routs.ToArray();
            // Residuals start at 1.0 for every pair until the first RoutingCompatibility read
            // stores real values.
            _routingConstraint = new Matrix(_routingLinks_Art.Length, 1, 1.0);
            _lambda = new LagrangeMultiplierMatrix(_routingLinks_Art.Length);
            _lambda.UseAugmented = true;
        }

        /// <summary>
        /// Builds the linear cost expression, the sum of cost times variable, over the variables
        /// that are not in excludeVariables, where null excludes nothing. It returns null when
        /// every variable is excluded or there are no links.
        /// </summary>
        public Symbol GetModsimObjectiveFunction(string[] excludeVariables)
        {
            List<Symbol> excluded = excludeVariables == null
                                        ? new List<Symbol>()
                                        : new List<Symbol>(
                                              Array.ConvertAll(excludeVariables, delegate(string s) { return (Symbol)s; }));

            Matrix costs = this.costs;
            Symbol expr = null;
            for (int i = 0; i < _symbolVars.Length; i++)
            {
                if (!excluded.Contains(_symbolVars[i]))
                {
                    if (expr == null)
                        expr = (Symbol)costs[i] * _symbolVars[i];
                    else
                        expr += (Symbol)costs[i] * _symbolVars[i];
                }
            }
            return expr;
        }
    }
}
