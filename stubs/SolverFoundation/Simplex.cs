// Plain stand-in for Microsoft Solver Foundation (no registry serves it): the bounded two-phase
// simplex behind SolverContext.Solve, shared with the ASquared stand-in's LinearSolver.
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ASquared")]

namespace Microsoft.SolverFoundation.Services
{
    /// <summary>
    /// Minimize solves a linear program with a dense two-phase tableau simplex, using Bland's rule
    /// and double arithmetic. It first shifts each variable onto nonnegative columns and adds a row
    /// for each variable whose bounds are both finite. It reports only Optimal, Infeasible or
    /// Unbounded and runs without any iteration or time limit. Solver Foundation's own solvers can
    /// also report other qualities, such as InfeasibleOrUnbounded or Unknown.
    /// </summary>
    internal static class Simplex
    {
        const double Eps = 1e-9;

        /// <summary>
        /// Minimizes c·x over rows a[i]·x (sense[i]: -1 &lt;=, 0 =, 1 &gt;=) b[i] and lo &lt;= x &lt;= hi;
        /// bounds may be infinite. x is null unless the result is Optimal.
        /// </summary>
        internal static SolverQuality Minimize(double[] c, double[][] a, int[] sense, double[] b, double[] lo, double[] hi, out double[] x)
        {
            // Each x_j becomes offset_j + u_pos - u_neg over nonnegative columns u (-1 where unused).
            int n = c.Length, nu = 0;
            double[] offset = new double[n];
            int[] pos = new int[n], neg = new int[n];
            List<double[]> rows = new List<double[]>();
            List<int> senses = new List<int>();
            List<double> rhs = new List<double>();
            List<int> boxed = new List<int>();
            for (int j = 0; j < n; j++)
            {
                pos[j] = neg[j] = -1;
                if (!double.IsInfinity(lo[j])) { offset[j] = lo[j]; pos[j] = nu++; if (!double.IsInfinity(hi[j])) boxed.Add(j); }
                else if (!double.IsInfinity(hi[j])) { offset[j] = hi[j]; neg[j] = nu++; }
                else { pos[j] = nu++; neg[j] = nu++; }
            }
            for (int i = 0; i < a.Length; i++)
            {
                double r = b[i];
                for (int j = 0; j < n; j++) r -= a[i][j] * offset[j];
                rows.Add(Map(a[i], pos, neg, nu)); senses.Add(sense[i]); rhs.Add(r);
            }
            foreach (int j in boxed)
            {
                double[] row = new double[nu];
                row[pos[j]] = 1;
                rows.Add(row); senses.Add(-1); rhs.Add(hi[j] - lo[j]);
            }

            // Tableau: structural columns, one slack per inequality, one artificial per >= or = row, rhs.
            int m = rows.Count, nSlack = 0, nArt = 0;
            for (int i = 0; i < m; i++)
            {
                if (rhs[i] < 0) { rows[i] = Array.ConvertAll(rows[i], v => -v); rhs[i] = -rhs[i]; senses[i] = -senses[i]; }
                if (senses[i] != 0) nSlack++;
                if (senses[i] != -1) nArt++;
            }
            int art0 = nu + nSlack, w = art0 + nArt;
            double[,] t = new double[m + 1, w + 1];
            int[] basis = new int[m];
            int s = nu, art = art0;
            for (int i = 0; i < m; i++)
            {
                for (int k = 0; k < nu; k++) t[i, k] = rows[i][k];
                t[i, w] = rhs[i];
                if (senses[i] != 0) { t[i, s] = -senses[i]; if (senses[i] == -1) basis[i] = s; s++; }
                if (senses[i] != -1)
                {
                    t[i, art] = 1; basis[i] = art++;
                    for (int k = 0; k <= w; k++) t[m, k] -= t[i, k];   // phase 1: minimize the artificials
                }
            }
            x = null;
            if (nArt > 0)
            {
                for (int k = art0; k < w; k++) t[m, k] = 0;
                Run(t, basis, art0, w);
                if (-t[m, w] > 1e-7 * (1 + Max(rhs))) return SolverQuality.Infeasible;
                // Pivot artificials left in the basis at zero out of it where the row allows.
                for (int i = 0; i < m; i++)
                    if (basis[i] >= art0)
                        for (int k = 0; k < art0; k++)
                            if (Math.Abs(t[i, k]) > Eps) { Pivot(t, basis, i, k); break; }
            }
            double[] cost = Map(c, pos, neg, nu);
            for (int k = 0; k <= w; k++) t[m, k] = k < nu ? cost[k] : 0;
            for (int i = 0; i < m; i++)
                if (basis[i] < nu && cost[basis[i]] != 0)
                {
                    double f = cost[basis[i]];
                    for (int k = 0; k <= w; k++) t[m, k] -= f * t[i, k];
                }
            if (!Run(t, basis, art0, w)) return SolverQuality.Unbounded;

            double[] u = new double[nu];
            for (int i = 0; i < m; i++) if (basis[i] < nu) u[basis[i]] = t[i, w];
            x = new double[n];
            for (int j = 0; j < n; j++)
                x[j] = offset[j] + (pos[j] >= 0 ? u[pos[j]] : 0) - (neg[j] >= 0 ? u[neg[j]] : 0);
            return SolverQuality.Optimal;
        }

        private static double[] Map(double[] coef, int[] pos, int[] neg, int nu)
        {
            double[] row = new double[nu];
            for (int j = 0; j < coef.Length; j++)
            {
                if (pos[j] >= 0) row[pos[j]] += coef[j];
                if (neg[j] >= 0) row[neg[j]] -= coef[j];
            }
            return row;
        }

        private static double Max(List<double> values)
        {
            double max = 0;
            foreach (double v in values) max = Math.Max(max, Math.Abs(v));
            return max;
        }

        // Pivots by Bland's rule over the first 'enter' columns; false when the objective is unbounded.
        private static bool Run(double[,] t, int[] basis, int enter, int w)
        {
            int m = basis.Length;
            while (true)
            {
                int e = -1;
                for (int k = 0; k < enter && e < 0; k++) if (t[m, k] < -Eps) e = k;
                if (e < 0) return true;
                int l = -1;
                double best = double.PositiveInfinity;
                for (int i = 0; i < m; i++)
                {
                    if (t[i, e] <= Eps) continue;
                    double r = t[i, w] / t[i, e];
                    if (r < best - Eps || (r <= best + Eps && basis[i] < basis[l])) { best = r; l = i; }
                }
                if (l < 0) return false;
                Pivot(t, basis, l, e);
            }
        }

        private static void Pivot(double[,] t, int[] basis, int row, int col)
        {
            int rows = t.GetLength(0), cols = t.GetLength(1);
            double p = t[row, col];
            for (int k = 0; k < cols; k++) t[row, k] /= p;
            for (int i = 0; i < rows; i++)
            {
                double f = t[i, col];
                if (i == row || f == 0) continue;
                for (int k = 0; k < cols; k++) t[i, k] -= f * t[row, k];
            }
            basis[row] = col;
        }
    }
}
