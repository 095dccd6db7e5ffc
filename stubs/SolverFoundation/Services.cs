// Plain stand-in for Microsoft Solver Foundation (no registry serves it): linear models over
// bounded real decisions, built from Terms and solved by the simplex in Simplex.cs.
using System;
using System.Collections.Generic;
using System.Text;

namespace Microsoft.SolverFoundation.Common
{
    /// <summary>A number; held as a double here.</summary>
    public struct Rational
    {
        private readonly double _value;
        public Rational(double value) { _value = value; }
        public static implicit operator Rational(double value) { return new Rational(value); }
        public double ToDouble() { return _value; }
    }
}

namespace Microsoft.SolverFoundation.Services
{
    using Microsoft.SolverFoundation.Common;

    public enum GoalKind { Minimize, Maximize }
    /// <summary>
    /// Only three qualities exist in this stub, unlike Solver Foundation, whose SolverQuality also
    /// has values such as Feasible, InfeasibleOrUnbounded and Unknown.
    /// </summary>
    public enum SolverQuality { Optimal, Infeasible, Unbounded }

    /// <summary>
    /// Directives carry no settings in this stub and Solve never reads them, unlike Solver
    /// Foundation, where a directive selects and configures the solver that runs.
    /// </summary>
    public class Directive { }
    public class SimplexDirective : Directive { }

    public class Domain
    {
        internal readonly double Lower, Upper;
        private Domain(double lower, double upper) { Lower = lower; Upper = upper; }
        public static Domain RealRange(Rational lower, Rational upper) { return new Domain(lower.ToDouble(), upper.ToDouble()); }
        public static Domain RealNonnegative { get { return new Domain(0, double.PositiveInfinity); } }
    }

    /// <summary>
    /// A linear expression (coefficients per decision plus a constant); a comparison gives a
    /// constraint term, the relation held in Sense (-1 &lt;=, 0 ==, 1 &gt;=).
    /// </summary>
    public class Term
    {
        internal readonly Dictionary<Decision, double> Coefficients = new Dictionary<Decision, double>();
        internal double Constant;
        internal int? Sense;

        public static implicit operator Term(double value) { Term t = new Term(); t.Constant = value; return t; }

        public static Term operator +(Term a, Term b) { return Combine(a, 1, b, 1); }
        public static Term operator -(Term a, Term b) { return Combine(a, 1, b, -1); }
        public static Term operator *(Term a, Term b)
        {
            if (a.Coefficients.Count == 0) return Combine(b, a.Constant, 0, 0);
            if (b.Coefficients.Count == 0) return Combine(a, b.Constant, 0, 0);
            throw new NotSupportedException("Only linear terms are supported.");
        }
        public static Term operator /(Term a, Term b)
        {
            if (b.Coefficients.Count != 0) throw new NotSupportedException("Only linear terms are supported.");
            return Combine(a, 1 / b.Constant, 0, 0);
        }
        public static Term operator ==(Term a, Term b) { return Relation(a, b, 0); }
        public static Term operator !=(Term a, Term b) { throw new NotSupportedException("A != constraint is not linear."); }
        public static Term operator <=(Term a, Term b) { return Relation(a, b, -1); }
        public static Term operator >=(Term a, Term b) { return Relation(a, b, 1); }

        private static Term Relation(Term a, Term b, int sense)
        {
            Term t = Combine(a, 1, b, -1);
            t.Sense = sense;
            return t;
        }

        private static Term Combine(Term a, double fa, Term b, double fb)
        {
            Term t = new Term();
            t.Constant = fa * a.Constant + fb * b.Constant;
            foreach (KeyValuePair<Decision, double> p in a.Coefficients) t.Add(p.Key, fa * p.Value);
            foreach (KeyValuePair<Decision, double> p in b.Coefficients) t.Add(p.Key, fb * p.Value);
            return t;
        }

        private void Add(Decision d, double value)
        {
            double v;
            Coefficients.TryGetValue(d, out v);
            Coefficients[d] = v + value;
        }

        public override bool Equals(object obj) { return ReferenceEquals(this, obj); }
        public override int GetHashCode() { return base.GetHashCode(); }
    }

    public class Decision : Term
    {
        private readonly Domain _domain;
        private readonly string _name;
        internal double Value;

        public Decision(Domain domain, string name)
        {
            _domain = domain;
            _name = name;
            Coefficients[this] = 1.0;
        }

        internal Domain Domain { get { return _domain; } }
        public string Name { get { return _name; } }
        public double ToDouble() { return Value; }
        public override string ToString() { return _name + ": " + Value; }
    }

    public class Model
    {
        internal readonly List<Decision> DecisionList = new List<Decision>();
        internal readonly List<KeyValuePair<string, Term>> Constraints = new List<KeyValuePair<string, Term>>();
        internal Term Goal;
        internal GoalKind Kind;

        public IEnumerable<Decision> Decisions { get { return DecisionList; } }
        public void AddDecision(Decision decision) { DecisionList.Add(decision); }

        public void AddConstraint(string name, Term constraint)
        {
            if (constraint.Sense == null) throw new ArgumentException("Constraint " + name + " is not a comparison.");
            Constraints.Add(new KeyValuePair<string, Term>(name, constraint));
        }

        public void AddConstraints(string name, params Term[] constraints)
        {
            for (int i = 0; i < constraints.Length; i++) AddConstraint(name + "_" + i, constraints[i]);
        }

        /// <summary>
        /// Only one goal is kept and its name is dropped, so each call replaces the last, unlike
        /// Solver Foundation, where a model can hold several goals solved in order of priority.
        /// </summary>
        public void AddGoal(string name, GoalKind kind, Term goal) { Goal = goal; Kind = kind; }
    }

    public class Solution
    {
        private readonly SolverQuality _quality;
        private readonly Model _model;
        internal Solution(Model model, SolverQuality quality) { _model = model; _quality = quality; }

        public SolverQuality Quality { get { return _quality; } }
        public IEnumerable<Decision> Decisions { get { return _model.Decisions; } }

        public string GetReport()
        {
            StringBuilder sb = new StringBuilder("Quality: " + _quality + Environment.NewLine);
            foreach (Decision d in _model.DecisionList) sb.AppendLine(d.ToString());
            return sb.ToString();
        }
    }

    /// <summary>One shared context holding the current model.</summary>
    public class SolverContext
    {
        private static readonly SolverContext _context = new SolverContext();
        private Model _model;

        public static SolverContext GetContext() { return _context; }
        public void ClearModel() { _model = null; }
        public Model CreateModel() { _model = new Model(); return _model; }

        /// <summary>Solves the current model; decisions keep their values unless the quality is Optimal.</summary>
        public Solution Solve(params Directive[] directives)
        {
            List<Decision> ds = _model.DecisionList;
            int n = ds.Count, m = _model.Constraints.Count;
            Dictionary<Decision, int> index = new Dictionary<Decision, int>();
            double[] c = new double[n], lo = new double[n], hi = new double[n];
            for (int j = 0; j < n; j++) { index[ds[j]] = j; lo[j] = ds[j].Domain.Lower; hi[j] = ds[j].Domain.Upper; }
            if (!ReferenceEquals(_model.Goal, null))
                foreach (KeyValuePair<Decision, double> p in _model.Goal.Coefficients)
                    c[index[p.Key]] = _model.Kind == GoalKind.Minimize ? p.Value : -p.Value;
            double[][] a = new double[m][];
            int[] sense = new int[m];
            double[] b = new double[m];
            for (int i = 0; i < m; i++)
            {
                Term t = _model.Constraints[i].Value;
                a[i] = new double[n];
                foreach (KeyValuePair<Decision, double> p in t.Coefficients) a[i][index[p.Key]] = p.Value;
                sense[i] = t.Sense.Value;
                b[i] = -t.Constant;
            }
            double[] x;
            SolverQuality quality = Simplex.Minimize(c, a, sense, b, lo, hi, out x);
            if (x != null) for (int j = 0; j < n; j++) ds[j].Value = x[j];
            return new Solution(_model, quality);
        }
    }
}
