// Plain stand-in for the ASquared library's optimization interfaces (no registry serves it): what a
// function or a model offers the conditional gradient solver, and the small LP direction solver.
using System;
using ASquared.SymbolicMath;
using Microsoft.SolverFoundation.Services;

namespace ASquared.ModelOptimization
{
    public enum ConstraintType { equal, lessOrEqual, greaterOrEqual }

    /// <summary>
    /// Which side of a variable the constraint rows bound: upperBounded keeps it at or above zero,
    /// lowerBounded at or below zero, bounded leaves both sides to the rows.
    /// </summary>
    public enum VariableType { lowerBounded, upperBounded, bounded }

    public interface IConditionalGradientSolvableFunction
    {
        Matrix costs { get; set; }
        Matrix decisions { get; set; }
        /// <summary>Nonzero where the solver replaces the cost with the objective's gradient.</summary>
        Matrix variableMask { get; }
        string[] variables { get; }
        Symbol ObjectiveFunction { get; }
        Matrix ConstraintMatrix { get; }
        Matrix ConstraintRhs { get; }
        VariableType[] VariableTypes { get; }
        ConstraintType[] ConstraintTypes { get; }
        bool IsConverged { get; set; }
        void Initialize();
    }

    /// <summary>A model whose own solve gives the direction vertex for the current costs of its objective.</summary>
    public interface IConditionalGradientSolvableModel
    {
        IConditionalGradientSolvableFunction objective { get; }
        void Run();
        /// <summary>Puts back the costs the model had at Init.</summary>
        void Reset();
        event EventHandler Init;
        event EventHandler IterBottom;
        event EventHandler Converged;
    }

    /// <summary>Minimizes costs·y over constraint rows and variable types with the Solver Foundation simplex.</summary>
    public class LinearSolver
    {
        private SolverQuality _quality;

        public SolverQuality Quality { get { return _quality; } }

        /// <summary>The minimizing y, or null when the program is infeasible or unbounded.</summary>
        public Matrix Minimize(Matrix costs, Matrix A, Matrix b, ConstraintType[] constraintTypes, VariableType[] variableTypes)
        {
            int n = costs.Length, m = A == null ? 0 : A.NumOfRows;
            double[][] rows = new double[m][];
            int[] sense = new int[m];
            for (int i = 0; i < m; i++)
            {
                rows[i] = new double[n];
                for (int j = 0; j < n; j++) rows[i][j] = A[i, j];
                sense[i] = constraintTypes[i] == ConstraintType.lessOrEqual ? -1 : constraintTypes[i] == ConstraintType.equal ? 0 : 1;
            }
            double[] lo = new double[n], hi = new double[n];
            for (int j = 0; j < n; j++)
            {
                VariableType type = variableTypes == null ? VariableType.upperBounded : variableTypes[j];
                lo[j] = type == VariableType.upperBounded ? 0 : double.NegativeInfinity;
                hi[j] = type == VariableType.lowerBounded ? 0 : double.PositiveInfinity;
            }
            double[] y;
            _quality = Simplex.Minimize(costs.To1DArray(), rows, sense, b == null ? new double[0] : b.To1DArray(), lo, hi, out y);
            return y;
        }
    }
}
