// Plain stand-in for the ASquared library's conditional gradient (Frank-Wolfe) solver (no registry
// serves it). Over a model, the model's own network solve with costs set to the objective's
// gradient is the direction step; over a function alone, a small linear program is.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using ASquared.SymbolicMath;

namespace ASquared.ModelOptimization
{
    public class ConditionalGradientSolver
    {
        private readonly IConditionalGradientSolvableModel _model;
        private readonly IConditionalGradientSolvableFunction _function;
        private readonly LinearSolver _linear = new LinearSolver();
        private double _tolerance = 0.001, _lineSearchTolerance = 0.001, _optimum, _totalOptimum, _value;
        private int _maxIterations = 100, _iteration, _step;
        private string _logFile = "";
        private Matrix _x, _origCosts;
        private Thread _thread;

        public event EventHandler IterBottom;
        public event EventHandler Converged;

        public ConditionalGradientSolver(IConditionalGradientSolvableModel model)
        {
            _model = model;
            _model.Init += delegate { Begin(Function); };
            _model.IterBottom += delegate { Step(Function.decisions); };
            // A finished time step starts the next one unconverged, at its original costs.
            _model.Converged += delegate { End(); _model.Reset(); IsConverged = false; };
        }

        public ConditionalGradientSolver(IConditionalGradientSolvableFunction function) { _function = function; }

        private IConditionalGradientSolvableFunction Function { get { return _model != null ? _model.objective : _function; } }
        public double Tolerance { get { return _tolerance; } set { _tolerance = value; } }
        public int MaxIterations { get { return _maxIterations; } set { _maxIterations = value; } }
        /// <summary>Width of the step-size bracket at which the line search stops.</summary>
        public double LineSearchTolerance { get { return _lineSearchTolerance; } set { _lineSearchTolerance = value; } }
        /// <summary>Objective value when the last time step (or function solve) converged.</summary>
        public double Optimum { get { return _optimum; } }
        public double TotalOptimum { get { return _totalOptimum; } }
        public bool IsConverged { get { return Function.IsConverged; } set { Function.IsConverged = value; } }

        /// <summary>A file that gets a text line per iteration; empty for none. Setting it starts the file anew.</summary>
        public string LogFile
        {
            get { return _logFile; }
            set
            {
                _logFile = value ?? "";
                if (_logFile != "") File.WriteAllText(_logFile, "Step,Iteration,Objective,Change,StepSize" + Environment.NewLine);
            }
        }

        public void Solve()
        {
            _totalOptimum = 0;
            _step = 0;
            if (_model != null) { _model.Run(); return; }

            Begin(_function);
            Matrix y = _function.decisions;
            while (true)
            {
                Step(y);
                if (IsConverged) break;
                y = _linear.Minimize(_function.costs, _function.ConstraintMatrix, _function.ConstraintRhs, _function.ConstraintTypes, _function.VariableTypes);
                // Without a feasible vertex the decisions stay where they are.
                if (y == null) { Log("no direction: LP " + _linear.Quality); IsConverged = true; break; }
                double[] yv = y;
                Array.Resize(ref yv, _x.Length);
                y = yv;
            }
            End();
        }

        public void SolveOnNewThread()
        {
            _thread = new Thread(Solve);
            _thread.Start();
        }

        public void WaitUntilSolved()
        {
            if (_thread != null) _thread.Join();
        }

        private void Begin(IConditionalGradientSolvableFunction f)
        {
            f.Initialize();
            _origCosts = f.costs.Copy();
            _x = null;
            _iteration = 0;
        }

        /// <summary>
        /// One iteration toward the vertex y: line search between the kept decisions and y (the first
        /// iteration of a step just takes y), new decisions, costs set to the gradient on masked
        /// variables, then convergence by Tolerance or MaxIterations.
        /// </summary>
        private void Step(Matrix y)
        {
            IConditionalGradientSolvableFunction f = Function;
            Symbol fxn = f.ObjectiveFunction;
            bool first = _x == null;
            if (first) _x = y;
            double before = Value(fxn, f.variables, _x);
            double t = 0;
            if (!first)
            {
                t = LineSearch(fxn, f.variables, _x, y);
                f.decisions = _x + t * (y - _x);
                _x = f.decisions;
            }
            _value = Value(fxn, f.variables, _x);
            _iteration++;
            f.costs = Gradient(fxn, f);
            IsConverged = !first && Math.Abs(before - _value) < _tolerance || _iteration >= _maxIterations;
            Log(_value + "," + (_value - before) + "," + t);
            EventHandler handler = IterBottom;
            if (handler != null) handler(this, EventArgs.Empty);
        }

        private void End()
        {
            _optimum = _value;
            _totalOptimum += _value;
            _step++;
            EventHandler handler = Converged;
            if (handler != null) handler(this, EventArgs.Empty);
            _x = null;
            _iteration = 0;
        }

        private Matrix Gradient(Symbol fxn, IConditionalGradientSolvableFunction f)
        {
            Matrix costs = _origCosts.Copy(), mask = f.variableMask;
            string[] vars = f.variables;
            double[] x = _x;
            List<string> present = fxn.Variables();
            for (int i = 0; i < vars.Length; i++)
                if (mask == null || mask[i] != 0)
                    costs[i] = present.Contains(vars[i]) ? fxn.Derivative(vars[i]).Subs(vars, x).ToDouble() : 0.0;
            return costs;
        }

        private static double Value(Symbol fxn, string[] vars, Matrix x)
        {
            return fxn.Subs(vars, x).ToDouble();
        }

        /// <summary>Golden-section search of the step size in [0, 1]; an end is taken when it does as well (no step on a tie with 0).</summary>
        private double LineSearch(Symbol fxn, string[] vars, Matrix x, Matrix y)
        {
            Matrix d = y - x;
            Func<double, double> phi = delegate(double s) { return Value(fxn, vars, x + s * d); };
            double g = (Math.Sqrt(5) - 1) / 2, a = 0, b = 1;
            double c = b - g * (b - a), e = a + g * (b - a), fc = phi(c), fe = phi(e);
            while (b - a > _lineSearchTolerance)
            {
                if (fc <= fe) { b = e; e = c; fe = fc; c = b - g * (b - a); fc = phi(c); }
                else { a = c; c = e; fc = fe; e = a + g * (b - a); fe = phi(e); }
            }
            double best = (a + b) / 2, fbest = phi(best), f1 = phi(1);
            if (f1 <= fbest) { best = 1; fbest = f1; }
            return phi(0) <= fbest ? 0 : best;
        }

        private void Log(string line)
        {
            if (_logFile != "") File.AppendAllText(_logFile, _step + "," + _iteration + "," + line + Environment.NewLine);
        }
    }
}
