/*
 * Loads or wraps a MODSIM Model and builds the objective chosen by the formulation from a
 * parameter object. It hooks the model's Compliant_Init, Compliant_Converged and
 * Compliant_ConvergedFinal events and re-raises them as Init, IterBottom and Converged. Setup must
 * have run before Run, which hands the model to Modsim.RunSolver and then closes any debug file
 * that Debug opened. LagrangianHydro builds a symbolic objective from weighted water terms plus
 * dispatchable and non-dispatchable hydropower energy terms scaled by multipliers.
 * LagrangeMultiplierMatrix moves a column of multipliers by a normalized step and reports
 * convergence, and HydroDebugger writes debug messages to a file.
 */
using System;
using System.Collections.Generic;

using ASquared.ModelOptimization;
using Melvorix.Modsim.ModsimModel;
using Melvorix.Modsim.ModsimIO;
using ASquared;
using ASquared.SymbolicMath;

namespace iwpm.optimization
{
    public class OptiModel : IConditionalGradientSolvableModel
    {
        /// <summary>
        /// Replaced in Setup by the model's fname.
        /// </summary>
        private string _filepath = "";

        private Model _model;
        private ObjectiveFormulation _objForm;
        /// <summary>
        /// Its runtime type must match _objForm: a boxed double for HydroTargets,
        /// LagrangianHydroInputs, EnvVsHydroInputs or TwoBusSystemInputs for the others.
        /// </summary>
        private object _parameters;
        private IConditionalGradientSolvableFunction _obj;
        /// <summary>
        /// Snapshot of the objective's costs taken in OnInit, written back by Reset.
        /// </summary>
        private Matrix _costs;
        /// <summary>
        /// Stays null until Debug is called while the objective implements IHydroDebuggable.
        /// </summary>
        private HydroDebugger _debugger = null;

        public Model MODSIMModel { get { return _model; } }
        public string FilePath { get { return _filepath; } }
        public int Iteration { get { return _model.mInfo.Iteration; } }
        /// <summary>
        /// Changing this alone does not rebuild the objective; it only takes effect the next time
        /// Parameters is assigned, so set ObjectiveForm first.
        /// </summary>
        public ObjectiveFormulation ObjectiveForm { get { return _objForm; } set { _objForm = value; } }

        public object Parameters
        {
            get { return _parameters; }
            // Each assignment builds a fresh objective from _model, so _model must already be set;
            // a value of the wrong type makes the cast throw InvalidCastException, and UserDefined
            // keeps whatever objective is already assigned.
            set
            {
                _parameters = value;
                switch (_objForm)
                {
                    case ObjectiveFormulation.UserDefined: break;
                    case ObjectiveFormulation.HydroTargets:
                        // Unboxing needs a boxed double exactly; a boxed int would throw here.
                        _obj = new HydroTargetSeeker(_model, (double)_parameters);
                        break;
                    case ObjectiveFormulation.Lagrangian:
                        _obj = new LagrangianHydro(_model, (LagrangianHydroInputs)_parameters);
                        break;
                    case ObjectiveFormulation.EnvVsHydro:
                        _obj = new EnvVsHydro(_model, (EnvVsHydroInputs)_parameters);
                        break;
                    case ObjectiveFormulation.TwoBusSystem:
                        _obj = new TwoBusSystem(_model, (TwoBusSystemInputs)_parameters);
                        break;
                    default:
                        // Only reachable for enum values outside the five named members, such as
                        // an integer cast to ObjectiveFormulation.
                        throw new NotImplementedException("The optimization ObjectiveFormulation." + _objForm.ToString() + " is not implemented in OptiModel.");
                }
            }
        }

        /// <summary>
        /// Setting an objective directly marks the formulation UserDefined, so a later Parameters
        /// assignment will not replace it.
        /// </summary>
        public IConditionalGradientSolvableFunction objective { get { return _obj; }
            set { 
                _obj = value; 
                _objForm = ObjectiveFormulation.UserDefined; 
            } 
        }

        /// <summary>
        /// Builds an empty model, fills it from the file, then runs the same Setup as the other
        /// constructor.
        /// </summary>
        public OptiModel(string filePath, ObjectiveFormulation formulation, object objectiveParameters)
        {

            _model = new Model();
            XYFileReader.Read(_model, filePath);

            Setup(_model, formulation, objectiveParameters);
        }
        public OptiModel(Model model, ObjectiveFormulation formulation, object objectiveParameters)
        {
            Setup(model, formulation, objectiveParameters);
        }

        /// <summary>
        /// _model is assigned before Parameters because every objective constructor in the switch
        /// takes _model; each call adds another set of handlers to the model's events.
        /// </summary>
        public void Setup(Model model, ObjectiveFormulation formulation, object objectiveParameters)
        {
            _model = model;
            _model.Compliant_Init += new EventHandler(OnInit);
            _model.Compliant_Converged += new EventHandler(OnIterBottom);
            _model.Compliant_ConvergedFinal += new EventHandler(OnConverged);

            _filepath = _model.fname;
            _objForm = formulation;
            Parameters = objectiveParameters;
        }
        public void Run()
        {
            // Only these two formulations switch hydropower on; the others leave the model's flag
            // as it is.
            if (this.ObjectiveForm == ObjectiveFormulation.HydroTargets || this.ObjectiveForm == ObjectiveFormulation.Lagrangian) _model.hydro.IsActive = true;
            // The check comes after the hydro flag is set, so that flag may already be changed
            // when this throws.
            if (objective == null) throw new NullReferenceException("The objective function in the IConditionalGradientSolvableModel must not be null.");
            Modsim.RunSolver(_model);
            // Closing here means each Run can be debugged only after a fresh Debug call.
            if (_debugger != null) _debugger.Close();
        }

        public void Reset()
        {
            // Does nothing before the first OnInit; otherwise it writes the snapshot to whatever
            // objective is current now.
            if( _costs != null ) objective.costs = _costs;
        }

        /// <summary>
        /// Only does something when the objective implements IHydroDebuggable. If the file fails to
        /// open, the failure is only printed and messages are dropped. The file of an earlier call is
        /// closed, and the file is closed when Run ends, so Debug must be called again before
        /// another Run is debugged.
        /// </summary>
        public void Debug(string outputfile) {
            if (_obj is IHydroDebuggable )
            {
                if (_debugger != null) _debugger.Close();
                // The debugger subscribes to the current objective's WritingDebug event; after
                // Close the subscription remains, but its handler writes nothing.
                _debugger = new HydroDebugger(outputfile, (IHydroDebuggable)_obj);
                if (_debugger.FailedToOpen) Console.WriteLine("Failed to open hydropower debug file... Is it in use?");
            }
        }

        #region
        /// <summary>
        /// Each forwards the sender and arguments it got from the model's matching event.
        /// </summary>
        public event EventHandler Init;
        public event EventHandler IterBottom;
        public event EventHandler Converged;
        private void OnInit(object sender, EventArgs e)
        {
            // Copying to a local keeps a handler removed between the null check and the call from
            // causing a null invocation.
            EventHandler init = Init;
            if (init != null) init(sender, e);
            // The snapshot is taken after Init subscribers run, so cost changes made in an Init
            // handler are what Reset later restores.
            _costs = objective.costs;
        }
        private void OnIterBottom(object sender, EventArgs e)
        {
            EventHandler iterBottom = IterBottom;
            if (iterBottom != null) iterBottom(sender, e);
        }
        private void OnConverged(object sender, EventArgs e)
        {
            EventHandler converged = Converged;
            if (converged != null) converged(sender, e);
        }
        #endregion
    }

    /// <summary>
    /// Objective made of the weighted MODSIM water terms plus symbolic hydropower energy terms for
    /// two unit groups, in either a multiplier form or a decomposition form.
    /// </summary>
    public class LagrangianHydro : OptiFunctionBase, IConditionalGradientSolvableFunction
    {
        /// <summary>
        /// Switches both hydro portions to the decomposition form, which reads EnergyDeficit and
        /// EnergyTargets; their Length is read, so leaving them null makes ObjectiveFunction throw.
        /// </summary>
        public bool UseOptimalityConditionDecomp = false;

        private Model _model;
        private HydroCalculator _dispHydroFxn; // the dispatchable hydroCalculator
        private HydroCalculator _nondispHydroFxn; // the non-dispatchable hydroCalculator
        
        private double _hydroweight;
        private double[] _lambda;
        /// <summary>
        /// The multiplier form needs exactly one mu per dispatchable unit, or the dispatchable
        /// portion is left out.
        /// </summary>
        private double[] _mu;
        private double[] _energyTargets;
        private double[] _energyDeficit;

        public double[] EnergyDeficit { get { return _energyDeficit; } set { _energyDeficit = value; } }
        public double[] EnergyTargets { get { return _energyTargets; } set { _energyTargets = value; } }
        public double HydroWeight { get { return _hydroweight; } set { _hydroweight = value; } }
        public double[] Lambda { get { return _lambda; } set { _lambda = value; } }
        public double[] Mu { get { return _mu; } set { _mu = value; } }

        /// <summary>
        /// Falls back to the base objective when there are no symbol variables; otherwise the
        /// variable names used by the hydro terms are passed to the water portion as exclusions,
        /// and a null hydro portion is simply not added.
        /// </summary>
        public override Symbol ObjectiveFunction
        {
            get
            {
                if (SymbolVariables.Length == 0) return base.ObjectiveFunction;

                Symbol nonDispHydro = GetNonDispatchablePortion();
                Symbol dispHydro = GetDispatchablePortion();

                // Names are not deduplicated, so a variable used by both groups appears twice.
                List<string> vars = new List<string>();
                if (nonDispHydro != null) vars.AddRange(nonDispHydro.Variables());
                if (dispHydro != null) vars.AddRange(dispHydro.Variables());
                Symbol modsimTerms = GetWaterPortion(vars.ToArray());

                if (nonDispHydro != null && dispHydro != null) return modsimTerms + nonDispHydro + dispHydro;
                else if (nonDispHydro != null) return modsimTerms + nonDispHydro;
                else if (dispHydro != null) return modsimTerms + dispHydro;
                else return modsimTerms;
            }
        }

        public LagrangianHydro(Model model, LagrangianHydroInputs inputs)
            : this(model, inputs.dispatchableUnits, inputs.nondispatchableUnits, inputs.weight_hydro, inputs.initialLambdas, inputs.initialMus)
        { }
        /// <summary>
        /// The unit strings are parsed into units of the model; the multiplier arrays are stored as
        /// given, so later changes the caller makes to them are seen here.
        /// </summary>
        public LagrangianHydro(Model model, string dispatchableUnits, string nondispatchableUnits, double weight_hydro, double[] initialLambdas, double[] initialMus)
            : base(model)
        {
            _model = model;
            _dispHydroFxn = new HydroCalculator(model, HydropowerUnit.GetHydroUnitsFromString(model, dispatchableUnits));
            _nondispHydroFxn = new HydroCalculator(model, HydropowerUnit.GetHydroUnitsFromString(model, nondispatchableUnits));

            _hydroweight = weight_hydro;
            _lambda = initialLambdas;
            _mu = initialMus;
        }

        /// <summary>
        /// Marks every flow link of any unit in either group; link numbers are 1-based, so link 3
        /// sets variableMask[2], and a link shared by units is just set to 1 again.
        /// </summary>
        private void SetupMask()
        {
            double[] variableMask = new double[_model.Links_All.Length];

            foreach ( HydropowerUnit unit in _dispHydroFxn.Units )
                foreach ( Link flowLink in unit.FlowLinks )
                    variableMask[flowLink.number-1] = 1;

            foreach (HydropowerUnit unit in _nondispHydroFxn.Units)
                foreach (Link flowLink in unit.FlowLinks)
                    variableMask[flowLink.number-1] = 1;

            this.variableMask = variableMask;
        }
        public override void Initialize()
        {
            // Order matters: the base and both calculators are initialized before the units are
            // prepared, and the mask is built last from the calculators' unit lists.
            base.Initialize();
            _dispHydroFxn.Initialize();
            _nondispHydroFxn.Initialize();

            HydroPreparer prep = new HydroPreparer(_model, _dispHydroFxn.Units, 99999999L);
            prep.Prepare();
            prep = new HydroPreparer(_model, _nondispHydroFxn.Units, 99999999L);
            prep.Prepare();

            SetupMask();
        }

        private Symbol GetNonDispatchablePortion()
        {
            Symbol nonDispHydro = null;
            // Decomposition form: the summed energy E of the non-dispatchable units is split
            // evenly over the lambdas, giving the sum over h of lambda[h]·(E/n + deficit[h]); with
            // two lambdas and units E0, E1 this is lambda0·((E0+E1)/2 + d0) + lambda1·((E0+E1)/2 +
            // d1).
            if (UseOptimalityConditionDecomp)
            {
                // Needs a non-dispatchable unit, one deficit per multiplier, and EnergyDeficit must be set.
                if (_nondispHydroFxn.Units.Length != 0 && _lambda.Length != 0 && _energyDeficit.Length == _lambda.Length)
                {
                    nonDispHydro = _nondispHydroFxn.Energy(0);
                    for (int h = 1; h < _nondispHydroFxn.Units.Length; h++)
                        nonDispHydro += _nondispHydroFxn.Energy(h);
                    nonDispHydro /= _lambda.Length;

                    Symbol sum = _lambda[0] * (nonDispHydro + _energyDeficit[0]);
                    for (int h = 1; h < _lambda.Length; h++)
                        sum += _lambda[h] * (nonDispHydro + _energyDeficit[h]);
                    nonDispHydro = sum;
                }
            }
            else
            {
                // Multiplier form: the sum of the lambdas times the sum of unit energies, so
                // lambdas [2, 3] give 5·(E0 + E1).
                if (_nondispHydroFxn.Units.Length != 0 && _lambda.Length != 0)
                {
                    Symbol sum = (Symbol)_lambda[0];
                    for (int h = 1; h < _lambda.Length; h++)
                        sum += (Symbol)_lambda[h];

                    nonDispHydro = _nondispHydroFxn.Energy(0);
                    for (int h = 1; h < _nondispHydroFxn.Units.Length; h++)
                        nonDispHydro += _nondispHydroFxn.Energy(h);

                    nonDispHydro = sum * nonDispHydro;
                }
            }
            return nonDispHydro;
        }
        private Symbol GetDispatchablePortion()
        {
            Symbol dispatchableHydro = null;
            if ( UseOptimalityConditionDecomp )
            {
                // Needs exactly one target per dispatchable unit; otherwise the portion stays null
                // and is left out.
                if (_energyTargets.Length != 0 && _dispHydroFxn.Units.Length == _energyTargets.Length)
                {
                    // C# gives ^ lower precedence than -, so ^ 2 applies to the whole difference
                    // Energy(h) - target, not to the target alone.
                    dispatchableHydro = _dispHydroFxn.Energy(0) - _energyTargets[0] ^ 2;
                    for (int h = 1; h < _dispHydroFxn.Units.Length; h++)
                        dispatchableHydro += _dispHydroFxn.Energy(h) - _energyTargets[h] ^ 2;
                }
            }
            else
            {
                if (_mu.Length != 0 && _dispHydroFxn.Units.Length == _mu.Length)
                {
                    // Each dispatchable unit's energy is weighted by its own mu.
                    dispatchableHydro = _dispHydroFxn.Energy(0) * _mu[0];
                    for (int h = 1; h < _dispHydroFxn.Units.Length; h++)
                        dispatchableHydro += _dispHydroFxn.Energy(h) * _mu[h];
                }
            }
            return dispatchableHydro;
        }
        private Symbol GetWaterPortion(string[] excludeVariables)
        {
            // HydroWeight multiplies the water terms, not the hydropower terms.
            return _hydroweight * GetModsimObjectiveFunction(excludeVariables);
        }
    }

    /// <summary>
    /// A single-column matrix with one row per multiplier, updated once per Update call.
    /// </summary>
    public class LagrangeMultiplierMatrix : Matrix
    {
        private double _alpha = 1;
        private Matrix _prevLagr = new Matrix();
        private Matrix _prevLagr2 = new Matrix();
        /// <summary>
        /// Starting at int.MaxValue makes the first Update take the reset branch.
        /// </summary>
        private int _prevIteration = int.MaxValue;
        private double _tolerance = .01;
        private int _maxIterations = 15;
        private int _innerIteration = 0;
        /// <summary>
        /// When true, Alpha keeps the value the caller set; otherwise Update recomputes it each
        /// call.
        /// </summary>
        private bool _useAugmented = false;

        #region Public Properties
        public double Tolerance
        {
            get { return _tolerance; }
            set { _tolerance = value; }
        }
        public int Iteration { get { return _innerIteration; } }
        public int MaxIterations
        {
            get { return _maxIterations; }
            set { _maxIterations = value; }
        }
        public double Alpha
        {
            get { return _alpha; }
            set { _alpha = value; }
        }
        public bool UseAugmented
        {
            get { return _useAugmented; }
            set { _useAugmented = value; }
        }
        #endregion

        public LagrangeMultiplierMatrix(int NumberOfMultipliers) : base(NumberOfMultipliers, 1, 1) { }
        /// <summary>
        /// Updates the lagrange multipliers 
        /// </summary>
        /// <param name="iteration"></param>
        /// <param name="constraintValue"></param>
        /// <returns>Returns true if we're done (i.e. we have converged)</returns>
        public bool Update(int iteration, Matrix constraintValue)
        {
            // An empty multiplier set is reported as converged straight away.
            if (this == null || this.table == null || this.NumOfRows == 0) return true;

            // Uses the inner count from before this call's reset or increment: a count of 0 gives
            // alpha 1, a count of 10 gives 0.5.
            if (!_useAugmented) _alpha = 1.0 / (1 + 0.1 * _innerIteration);
            // An outer iteration lower than the last one seen (a new run, or the first call)
            // restarts the multipliers and the inner count; an equal or higher one takes a step.
            if (_prevIteration > iteration)
            {
                _innerIteration = 0;
                this.table = new Matrix(this.NumOfRows, 1, 1).table;
                // _prevLagr2 is not cleared here, but the shift below copies this emptied history
                // into it.
                _prevLagr = new Matrix();
            }
            else
            {
                _innerIteration++;
                this.table = Lagr(_alpha, constraintValue).table;
            }

            bool done = false;
            // Convergence is tested only when both earlier states match the current size, so the
            // two calls that follow a reset cannot report done.
            if (_prevLagr.Length == this.Length && _prevLagr2.Length == this.Length)
            {
                // Stops when the inner count passes the limit, when the constraint value is within
                // tolerance, or when the multipliers barely differ from those two steps back
                // relative to the last step's size.
                done =   _innerIteration > _maxIterations 
                      || constraintValue.Abs() < _tolerance
                      || (_prevLagr2 - this).Magnitude() / _prevLagr.Magnitude() < _tolerance;
                if (!done)
                    done = ((_prevLagr - _prevLagr2).Abs() < _tolerance && (_prevLagr - this).Abs() < _tolerance);
                
            }

            _prevIteration = iteration;
            _prevLagr2.table = _prevLagr.table;
            _prevLagr.table = this.table;

            return done;
        }

        /// <summary>
        /// Steps along the constraint value divided by its Magnitude, so the step size is set by
        /// alpha: with alpha 0.5 and a magnitude of 5, each entry moves by 0.1 times its constraint
        /// entry. A value already within tolerance leaves the multipliers unchanged and avoids
        /// dividing by a near-zero magnitude.
        /// </summary>
        private Matrix Lagr(double alpha, Matrix constraintValue)
        {
            if (constraintValue.Abs() < _tolerance) return this;
            else return this + alpha * constraintValue / constraintValue.Magnitude();
        }
    }

    /// <summary>
    /// Writes each WritingDebug message from one object as a line in a file.
    /// </summary>
    public class HydroDebugger
    {
        private bool _failed = false;
        private System.IO.StreamWriter _sw = null;

        public bool FailedToOpen {  get{ return _failed; } }

        public HydroDebugger(string outputfile, IHydroDebuggable hydroObject)
        {
            try
            {
                _sw = new System.IO.StreamWriter(outputfile);
                // AutoFlush puts each message on disk as soon as it is written, even if Close is
                // never reached.
                _sw.AutoFlush = true;
                _failed = false;
            }
            catch
            {
                // Any exception while opening is swallowed; the failure is visible only through
                // FailedToOpen.
                _sw = null;
                _failed = true;
            }
            // Subscribes even when opening failed; the handler then drops every message.
            hydroObject.WritingDebug += new EventHandler<MessageEventArgs>(_hydroObject_WritingDebug);
        }

        private void _hydroObject_WritingDebug(object sender, MessageEventArgs e)
        {
            if (_sw != null) _sw.WriteLine(e.Message);
        }

        public void Close()
        {
            // Safe to call more than once; afterwards messages are dropped but the event
            // subscription remains.
            if (_sw != null) _sw.Close();
            _sw = null;
        }
    }
}
