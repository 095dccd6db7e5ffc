using System;
using System.Collections.Generic;
using System.IO;
using ASquared;
using ASquared.ModelOptimization;
using ASquared.SymbolicMath;
using Microsoft.SolverFoundation.Services;
using Xunit;

namespace iwpm.optimization.Tests
{
    /// <summary>The rules of the ASquared and Solver Foundation stand-ins that the jobs rest on.</summary>
    public class StandInTests
    {
        [Fact]
        public void SymbolDerivativeAndSubs()
        {
            Symbol x = "x", y = "y";
            Symbol f = 3 * (x ^ 2) + x * y - y / 2;
            string[] names = { "x", "y" };
            double[] at = { 2, 5 };
            Assert.Equal(17.0, f.Derivative("x").Subs(names, at).ToDouble(), 9);
            Assert.Equal(1.5, f.Derivative("y").Subs(names, at).ToDouble(), 9);
            Assert.Equal(19.5, (double)f.Subs(names, at), 9);

            Symbol g = f.Subs("x", y + 1);
            Assert.Equal(new List<string> { "y" }, g.Variables());
            Assert.Equal(3 * 36 + 30 - 2.5, g.Subs(new[] { "y" }, new[] { 5.0 }).ToDouble(), 9);
            Assert.Throws<InvalidOperationException>(() => g.ToDouble());
            Assert.Contains(new Symbol("y"), new List<Symbol> { x, y });
        }

        /// <summary>min (x-2)^2 + (y-2)^2 over x + y &lt;= 2, x, y &gt;= 0: the optimum (1, 1) sits on the row.</summary>
        class Quadratic : IConditionalGradientSolvableFunction
        {
            public Matrix costs { get; set; }
            public Matrix decisions { get; set; }
            public Matrix variableMask { get { return new Matrix(2, 1.0); } }
            public string[] variables { get { return new[] { "x", "y" }; } }
            public Symbol ObjectiveFunction { get { return ((new Symbol("x") - 2) ^ 2) + ((new Symbol("y") - 2) ^ 2); } }
            public Matrix ConstraintMatrix { get { return new Matrix(1, 2, 1.0); } }
            public Matrix ConstraintRhs { get { return new Matrix(1, 2.0); } }
            public VariableType[] VariableTypes { get { return new[] { VariableType.upperBounded, VariableType.upperBounded }; } }
            public ConstraintType[] ConstraintTypes { get { return new[] { ConstraintType.lessOrEqual }; } }
            public bool IsConverged { get; set; }
            public void Initialize() { costs = new Matrix(2, 0.0); decisions = new Matrix(2, 0.0); }
        }

        [Fact]
        public void LineSearchAndConvergence()
        {
            Quadratic f = new Quadratic();
            ConditionalGradientSolver solver = new ConditionalGradientSolver(f);
            solver.Tolerance = 1e-9;
            solver.MaxIterations = 50;
            solver.LineSearchTolerance = 1e-6;
            int iterations = 0, converged = 0;
            solver.IterBottom += delegate { iterations++; };
            solver.Converged += delegate { converged++; };
            solver.Solve();
            Assert.Equal(1.0, f.decisions[0], 3);
            Assert.Equal(1.0, f.decisions[1], 3);
            Assert.Equal(2.0, solver.Optimum, 4);
            Assert.True(solver.IsConverged);
            Assert.InRange(iterations, 2, 49);
            Assert.Equal(1, converged);

            solver.MaxIterations = 1;
            solver.Solve();
            Assert.Equal(0.0, f.decisions[0]);
            Assert.Equal(8.0, solver.Optimum, 9);
        }

        [Fact]
        public void LinearProgramOptimumAndInfeasibleQuality()
        {
            SolverContext context = SolverContext.GetContext();
            context.ClearModel();
            Model model = context.CreateModel();
            Decision x = new Decision(Domain.RealRange(0, 4), "x"), y = new Decision(Domain.RealNonnegative, "y");
            model.AddDecision(x);
            model.AddDecision(y);
            model.AddConstraints("rows", 2 * y <= 12, 3 * x + 2 * y <= 18);
            model.AddGoal("profit", GoalKind.Maximize, 3 * x + 5 * y);
            Assert.Equal(SolverQuality.Optimal, context.Solve(new SimplexDirective()).Quality);
            Assert.Equal(2.0, x.ToDouble(), 9);
            Assert.Equal(6.0, y.ToDouble(), 9);

            context.ClearModel();
            model = context.CreateModel();
            Decision a = new Decision(Domain.RealRange(-10, 10), "a"), b = new Decision(Domain.RealNonnegative, "b");
            model.AddDecision(a);
            model.AddDecision(b);
            model.AddConstraint("cover", a + 2 * b >= 4);
            model.AddConstraint("tie", a - b == 1);
            model.AddGoal("cost", GoalKind.Minimize, a + b);
            Assert.Equal(SolverQuality.Optimal, context.Solve(new SimplexDirective()).Quality);
            Assert.Equal(2.0, a.ToDouble(), 9);
            Assert.Equal(1.0, b.ToDouble(), 9);
            model.AddConstraint("clash", a + b <= 1);
            Assert.Equal(SolverQuality.Infeasible, context.Solve(new SimplexDirective()).Quality);

            // The direction LP of the solver: lowerBounded keeps a variable at or below zero.
            LinearSolver lp = new LinearSolver();
            Matrix A = new Matrix(2, 2, 0.0);
            A[0, 0] = 1;
            A[1, 1] = 1;
            Matrix v = lp.Minimize(new double[] { 1, -1 }, A, new double[] { -2, 3 },
                new[] { ConstraintType.greaterOrEqual, ConstraintType.lessOrEqual }, new[] { VariableType.lowerBounded, VariableType.upperBounded });
            Assert.Equal(new[] { -2.0, 3.0 }, v.To1DArray());
        }

        [Fact]
        public void BoundsRoundTrip()
        {
            Bounds b = Bounds.FromString(new Bounds(-1.5, 110).ToString());
            Assert.Equal("[-1.5,110]", b.ToString());
            Assert.True(b.IsOutsideBounds(-2));
            Assert.False(b.IsOutsideBounds(100));
            Assert.Equal(-1.5, b.ClosestBoundedValue(-2));
            Assert.Equal(110.0, b.ClosestBoundedValue(120));
        }

        class Mapper : LinearMapper
        {
            public int SampleIndex { get { return 1; } }
            public string[] Variables { get { return new[] { "a", "b" }; } }
            public Symbol[] Symbols { get { return new[] { new Symbol("q_1") * 2, new Symbol("q_2") + 1 }; } }
            public double[] Values { get { return new[] { 2 * 3.0, 4.0 + 1 }; } }
        }

        [Fact]
        public void LinearModelValueAndSymbolAgree()
        {
            string dir = Path.Combine(Path.GetTempPath(), "standin" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "w.csv"), "# weights\nIntercept,a,b,T\n1,0.5,2,3\n");
            File.WriteAllText(Path.Combine(dir, "d.csv"), "T\n10\n20\n");
            LinearModeler model = new LinearModeler(Path.Combine(dir, "w.csv"), Path.Combine(dir, "d.csv"), new Mapper(), "#");
            Directory.Delete(dir, true);

            double value = model.EvaluateCurrent(0);
            Assert.Equal(1 + 0.5 * 6 + 2 * 5 + 3 * 20, value, 9);
            Assert.Equal(value, model.CurrEval);
            Symbol sym = model.GetCurrent(0, true);
            Assert.Equal(new List<string> { "q_1", "q_2" }, sym.Variables());
            Assert.Equal(value, sym.Subs(new[] { "q_1", "q_2" }, new[] { 3.0, 4.0 }).ToDouble(), 9);
        }
    }
}
