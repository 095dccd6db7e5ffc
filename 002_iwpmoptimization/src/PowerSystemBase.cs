/*
 * Builds a power-dispatch problem over a set of hydropower targets, in which each target gets one
 * energy variable P_i, bounded by its pump, turbine or reserve capacity times the timestep length.
 * Initialize builds two forms at once: a matrix form (cost vector, constraint rows, right-hand
 * sides and type lists) grown through AddConstraint and AddVariable, and, when RunAsLinearProblem
 * is set, a Solver Foundation model that minimizes weighted deviation from the original targets
 * plus swing import and export. SolveLinear fills the decisions, and SetPowerInjections writes
 * them back into the targets. UpdateMultipliers then feeds target energy minus decision into the
 * Lagrange multipliers that ObjectiveFunction uses.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melvorix.Modsim.ModsimModel;
using ASquared;
using ASquared.ModelOptimization;
using Microsoft.SolverFoundation.Common;
using Microsoft.SolverFoundation.Services;
using ASquared.SymbolicMath;

namespace iwpm.optimization
{
    public class PowerSystemBase : IConditionalGradientSolvableFunction
    {
        public enum ObjectiveType
        {
            Lagrangian,
            AugmentedLagrangian
        }
        event EventHandler _eventInitializing;
        public event EventHandler Initializing
        {
            add { _eventInitializing += value; }
            remove { _eventInitializing -= value; }
        }

        event EventHandler _eventInitialized;
        public event EventHandler Initialized
        {
            add { _eventInitialized += value; }
            remove { _eventInitialized -= value; }
        }

        ObjectiveType _type = ObjectiveType.AugmentedLagrangian;
        Melvorix.Modsim.ModsimModel.Model _model;
        /// <summary>
        /// One copy per target of its energy target table, with rows indexed by model time step;
        /// only column 0 is read or written.
        /// </summary>
        double[][,] _origTargets;
        HydropowerTarget[] _targets;

        Symbol _fxn;
        Matrix _c; // The cost vector
        Matrix _A; // The constraint matrix
        Matrix _b; // The constraint bounds.
        Matrix _origCosts; // original costs
        Matrix _decisions;
        Matrix _mask;
        List<VariableType> _vTypeList;
        List<ConstraintType> _cTypeList;
        string[] _vars;
        Symbol[] _symVars;
        bool _isConverged;
        double _weight;
        bool _linearProblem = true;
        LinearSolver _linearSolver;
        /// <summary>
        /// Shared by Initialize, which clears and rebuilds its model, and by SolveLinear, which
        /// solves whatever model the context holds.
        /// </summary>
        SolverContext _context = SolverContext.GetContext();
        Microsoft.SolverFoundation.Services.Model _linearModel = null;
        LagrangeMultiplierMatrix _mu;
        EventArgs _emptyArgs = new EventArgs();
        /// <summary>
        /// Right-hand side of the EnergyBalance constraint, so it must be set before Initialize to
        /// take effect.
        /// </summary>
        double _load = 0;

        public Matrix variableMask { get { return _mask; } }
        public Matrix costs { get { return _c; } set { _c = value;} }
        public Matrix decisions { get { return _decisions; } set { _decisions = value; } }
        public Matrix ConstraintMatrix { get { return _A; } set { _A = value; } }
        public Matrix ConstraintRhs { get { return _b; } set { _b = value; } }
        public VariableType[] VariableTypes
        {
            get { return _vTypeList.ToArray(); }
            set { _vTypeList = new List<VariableType>(value); }
        }
        public List<VariableType> VariableTypesList
        {
            get { return _vTypeList; }
            set { _vTypeList = value; }
        }
        public ConstraintType[] ConstraintTypes
        {
            get { return _cTypeList.ToArray(); }
            set { _cTypeList = new List<ConstraintType>(value); }
        }
        public List<ConstraintType> ConstraintTypesList
        {
            get { return _cTypeList; }
            set { _cTypeList = value; }
        }
        public string[] variables { get { return _vars; } }
        public bool IsConverged { get { return _isConverged; } set { _isConverged = value; } }
        public double[][,] OriginalTargets { get { return _origTargets; } set { _origTargets = value; } }
        public double Weight { get { return _weight; } set { _weight = value; } }
        public double Load { get { return _load; } set { _load = value; } }
        public double TimestepHours
        {
            get
            {
                // The cast throws if the model's time step is not a ModsimUserDefinedTimeStep, and
                // the length is taken at the current period's start date. A one-day step gives 24.
                TimeSpan ts = ((ModsimUserDefinedTimeStep)_model.timeStep).ToTimeSpan(_model.mInfo.CurrentBegOfPeriodDate);
                return ts.TotalHours;
            }
        }
        public bool RunAsLinearProblem { get { return _linearProblem; } set { _linearProblem = value; } }
        public LinearSolver LinearSolver { get { return _linearSolver; } set { _linearSolver = value; } }
        public LagrangeMultiplierMatrix Mu { get { return _mu; } }
        public ObjectiveType ObjType { get { return _type; } set { _type = value; } }
        public Microsoft.SolverFoundation.Services.Model LinearModel { get { return _linearModel; } set { _linearModel = value; } }

        public double[] CurrentOriginalTargets
        {
            get
            {
                double[] dOrig = new double[_origTargets.Length];
                // Reads column 0 of the current time step row for each target, in target order.
                for(int i=0; i<_origTargets.Length; i++) dOrig[i] = _origTargets[i][_model.mInfo.CurrentModelTimeStepIndex, 0];
                return dOrig;
            }
        }

        public PowerSystemBase(Melvorix.Modsim.ModsimModel.Model model) : this(model, null) { }

        public PowerSystemBase(Melvorix.Modsim.ModsimModel.Model model, HydropowerTarget[] targets)
        {
            _model = model;
            // With no targets given, the model's own hydro targets are used.
            if (targets == null) _targets = _model.hydro.HydroTargets;
            else _targets = targets;
            _origTargets = new double[_targets.Length][,];
            for (int i = 0; i < _targets.Length; i++)
            {
                double[,] origTargets = _targets[i].EnergyTargets;
                int rows = origTargets.GetLength(0);
                int cols = origTargets.GetLength(1);
                _origTargets[i] = new double[rows, cols];
                // Copies element by element into new arrays, so later changes to a target's
                // EnergyTargets table leave these originals untouched.
                for (int j = 0; j < cols; j++)
                {
                    for (int k = 0; k < rows; k++) _origTargets[i][k, j] = origTargets[k, j];
                }
            }
        }

        public Symbol ObjectiveFunction
        {
            // Needs Initialize to have run first, since _symVars and _mu are created there. The
            // symbolic result is rebuilt from zero on every read.
            get
            {
                _fxn = 0;
                Symbol tmp;
                for (int i = 0; i < _targets.Length; i++)
                {
                    tmp = _symVars[i] - getOrigTarget(i);
                    // With weight 2, P_i = 5 and an original target of 3, this adds 2 * (5 - 3)^2
                    // = 8.
                    _fxn += _weight * (tmp ^ 2);  // weighted sum of squared error

                    if (_type == ObjectiveType.AugmentedLagrangian)
                    {
                        // Constraint value is target energy minus the decision, the same quantity
                        // ConstraintValue returns. The penalty adds mu_i times it plus Alpha/2
                        // times its square.
                        tmp = _targets[i].Energy - _symVars[i];
                        _fxn += _mu[i] * tmp + (_mu.Alpha / 2) * (tmp ^ 2);
                    }
                    else if (_type == ObjectiveType.Lagrangian)
                    {
                        _fxn += (-_mu[i]) * _symVars[i];
                    }
                }
                return _fxn;
            }
        }

        public void Initialize()
        {
            // Subscribers run before any state is reset, so they can still adjust Weight, Load,
            // ObjType or RunAsLinearProblem.
            if (_eventInitializing != null) _eventInitializing(this, _emptyArgs);
            _isConverged = false;
            _vars = new string[_targets.Length];
            _symVars = new Symbol[_targets.Length];
            _mask = new Matrix(_targets.Length, 1.0);
            _vTypeList = new List<VariableType>(_targets.Length);
            _cTypeList = new List<ConstraintType>(_targets.Length);
            // Matrix form starts with one equality row of ones over all P variables, which sets
            // their sum to the summed target energy.
            _c = new Matrix(_targets.Length, 1, 1);
            _cTypeList.Add(ConstraintType.equal);
            _A = new Matrix(1, _targets.Length, 1);
            _b = new Matrix(1, 1, HydroTargetUpdater.SumEnergy(_targets, true, false));

            _context.ClearModel();
            _linearModel = _context.CreateModel();
            List<Decision> decList = new List<Decision>();
            Decision dec; // decision variable used in adding decisions to model
            Term targetTerm = 0; // An objective portion which targets original energy target
            int i=0;
            for (; i < _targets.Length; i++)
            {
                _vars[i] = "P_" + i;
                _symVars[i] = _vars[i];
                if (_targets[i].HasOnlyPumps)
                {
                    // Pump-only targets can only consume: with 50 MW over 24 hours the range is
                    // [-1200, 0]. The matching matrix row stores the lower bound.
                    dec = new Decision(Domain.RealRange((Rational)(-_targets[i].PowerCapacityMW * TimestepHours), (Rational)0), _vars[i]);
                    _linearModel.AddDecision(dec);
                    AddConstraint(i, 1.0, -_targets[i].PowerCapacityMW * TimestepHours, ConstraintType.greaterOrEqual);
                    _vTypeList.Add(VariableType.lowerBounded);
                }
                else if (_targets[i].HasOnlyTurbines)
                {
                    // Turbine-only targets can only generate, from 0 up to capacity times hours.
                    dec = new Decision(Domain.RealRange((Rational)0, (Rational)(_targets[i].PowerCapacityMW * TimestepHours)), _vars[i]);
                    _linearModel.AddDecision(dec);
                    AddConstraint(i, 1.0, +_targets[i].PowerCapacityMW * TimestepHours, ConstraintType.lessOrEqual);
                    _vTypeList.Add(VariableType.upperBounded);
                }
                else
                {
                    // Mixed targets range from minus the down reserve to plus the up reserve, and
                    // each side adds its own matrix row.
                    dec = new Decision(Domain.RealRange((Rational)(-_targets[i].DownReserveCapacityMW*TimestepHours), (Rational)(_targets[i].UpReserveCapacityMW*TimestepHours)), _vars[i]);
                    _linearModel.AddDecision(dec);
                    AddConstraint(i, 1.0, _targets[i].UpReserveCapacityMW*TimestepHours, ConstraintType.lessOrEqual);
                    AddConstraint(i, 1.0, -_targets[i].DownReserveCapacityMW*TimestepHours, ConstraintType.greaterOrEqual);
                    _vTypeList.Add(VariableType.bounded);
                }
                decList.Add(dec);
            }
            if (_linearProblem)
            {
                // Costs of the P variables are reset to zero, so only the slack pairs added below
                // carry cost.
                _c = new Matrix(_targets.Length, 0.0);
                // Adding target constraints and objective for the decision s.
                i = 0;
                Term tmpTerm; // Term used in adding constraints.
                for (; i < _targets.Length; i++)
                {
                    tmpTerm = decList[i];
                    dec = new Decision(Domain.RealNonnegative, "s_plus_" + i);
                    _linearModel.AddDecision(dec);
                    targetTerm += _weight * dec;
                    // The constraint reads P_i - s_plus + s_neg = original target. Both slacks
                    // cost the weight, so the goal sums weighted absolute deviations: with P_i 7
                    // and a target of 4, s_plus is 3.
                    tmpTerm -= dec;

                    dec = new Decision(Domain.RealNonnegative, "s_neg_" + i);
                    _linearModel.AddDecision(dec);
                    targetTerm += _weight * dec;
                    tmpTerm += dec;

                    _linearModel.AddConstraint("excess_"+i, tmpTerm == (double)_origTargets[i][_model.mInfo.CurrentModelTimeStepIndex, 0]);
                    // Slack columns are appended after the P columns. With three targets, target 0
                    // gets columns 3 and 4, target 1 gets 5 and 6, and so on.
                    int iPlus = AddVariable(_weight, VariableType.upperBounded);
                    int iMinus = AddVariable(_weight, VariableType.upperBounded);
                    int[] variables = new int[] { i, iPlus, iMinus};
                    double[] weights = new double[] { 1.0, 1.0, -1.0};
                    AddConstraint(variables, weights, _origTargets[i][_model.mInfo.CurrentModelTimeStepIndex, 0], ConstraintType.equal);
                }
                // Create the energy balance equation and add a penalty function for swing.
                dec = new Decision(Domain.RealNonnegative, "swingImport");
                _linearModel.AddDecision(dec);
                // Import joins decList so it counts toward the balance sum. Export does not, and
                // is subtracted separately below.
                decList.Add(dec);
                // Swing costs 100 times the deviation weight, so the solver prefers moving off the
                // original targets before importing or exporting.
                targetTerm += (_weight * 100) * dec;

                dec = new Decision(Domain.RealNonnegative, "swingExport");
                _linearModel.AddDecision(dec);
                targetTerm += (_weight * 100) * dec;

                Term term = 0.0;
                i = 0;
                for (; i < decList.Count; i++) term += decList[i];
                // After the loop, dec still holds swingExport, giving sum of P_i + swingImport -
                // swingExport = load.
                term -= dec;
                _linearModel.AddConstraint("EnergyBalance", term == _load);

                _linearModel.AddGoal("EnergyTarget", GoalKind.Minimize, targetTerm);
            }
            // Multipliers survive repeated Initialize calls while the target count is unchanged.
            // Alpha and UseAugmented are only set when a new matrix is created.
            if (_mu == null || _mu.Length != _targets.Length)
            {
                _mu = new LagrangeMultiplierMatrix(_targets.Length);
                _mu.Alpha = _weight * 100.0;
                _mu.UseAugmented = (_type == ObjectiveType.AugmentedLagrangian);
            }

            // Starting decisions are the targets' current EnergyTarget values. Costs are copied
            // after every column has been added.
            _decisions = EnergyTargets();
            _origCosts = _c.Copy();
            if (_eventInitialized != null) _eventInitialized(this, _emptyArgs);
        }

        public double getOrigTarget(int targetIndex) 
        { 
            return _origTargets[targetIndex][_model.mInfo.CurrentModelTimeStepIndex, 0]; 
        }

        public void setOrigTarget(int targetIndex, double value) 
        {
            _origTargets[targetIndex][_model.mInfo.CurrentModelTimeStepIndex, 0] = value; 
        }

        /// <summary>
        /// Convenience form for a single-variable row, returning the new row index.
        /// </summary>
        public int AddConstraint(int variable, double weight, double rhs, ConstraintType type)
        {
            int[] variables = new int[] { variable };
            return AddConstraint(variables, new double[] { weight }, rhs, type);
        }

        public int AddConstraint(int[] variables, double[] weights, double rhs, ConstraintType type)
        {
            // Lets constraints be added before Initialize has created the matrices.
            if (_A == null)
            {
                _A = new Matrix();
                _b = new Matrix();
                _cTypeList = new List<ConstraintType>();
            }

            // New row index equals the old row count. Only the listed columns get weights, and
            // weights must have at least as many entries as variables.
            int row = _A.NumOfRows;
            _A.AppendRows(1);
            _b.AppendRows(new Matrix(1, 1, rhs));
            for (int i = 0; i < variables.Length; i++) _A[row, variables[i]] = weights[i];
            _cTypeList.Add(type);
            return row;
        }

        public int AddVariable(double cost, VariableType type)
        {
            // Index of the new variable is the old length of the cost vector. _A and _c must
            // already exist, so this depends on Initialize or the setters.
            int var = _c.NumOfRows;
            _A.AppendCols(1);
            _c.AppendRows(1);
            _c[var] = cost;
            _vTypeList.Add(type);
            return var;
        }

        public void SolveLinear()
        {     
            // Solves the model currently held by the shared context, which Initialize builds.
            Solution solution = _context.Solve(new Microsoft.SolverFoundation.Services.Directive[] { new SimplexDirective() });
            if (solution.Quality != SolverQuality.Optimal)
            {
                // A non-optimal result is reported through the model's error event and the
                // console, yet decisions are still read from the solution below.
                _model.FireOnError("Power solver solution quality is: " + solution.Quality.ToString());
                Console.WriteLine("Power solver solution quality is: " + solution.Quality.ToString());
                Console.WriteLine("Solution report: ");
                Console.WriteLine(solution.GetReport());
            }
            List<Decision> decLists = new List<Decision>(solution.Decisions);
            // Values follow the order of solution.Decisions. SetPowerInjections treats the first
            // entries as the P variables, so it relies on that order.
            _decisions = Array.ConvertAll<Decision, double>(decLists.ToArray(), (Decision dec) => dec.ToDouble());
        }

        public Matrix EnergyTargets()
        {
            Matrix energyTargets = new Matrix(_targets.Length, 1, 0.0);
            for (int i = 0; i < _targets.Length; i++) energyTargets[i] = _targets[i].EnergyTarget;
            return energyTargets;
        }

        public void SetPowerInjections()
        {
            // Does nothing before any decisions exist. Otherwise each target's EnergyTarget is
            // overwritten, and the hydro state is then updated once.
            if (_decisions != null)
            {
                for (int i = 0; i < _targets.Length; i++) _targets[i].EnergyTarget = _decisions[i];
                _model.hydro.Update();
            }
        }

        public Matrix ConstraintValue()
        {
            // Returns null when there are no decisions. Otherwise it gives target energy minus
            // decision for each target, matching the penalty term in ObjectiveFunction.
            if (_decisions == null) return null;
            Matrix decConstraint = new Matrix(_targets.Length, 1, 0.0);
            for (int i = 0; i < _targets.Length; i++) decConstraint[i] = _targets[i].Energy - _decisions[i];
            return decConstraint;
        }

        public bool UpdateMultipliers()
        {
            // Decisions are pushed into the targets first, so the constraint values passed to the
            // multipliers are computed after the hydro update. The result of _mu.Update is
            // returned unchanged.
            SetPowerInjections();
            return _mu.Update(_model.mInfo.Iteration, ConstraintValue());
        }
    }
}
