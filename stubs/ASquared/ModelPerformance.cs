// Plain stand-in for the ASquared library's model statistics (no registry serves it): plain fit
// statistics of simulated against observed values.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace ASquared.ModelStatistics
{
    public class ModelPerformance
    {
        private readonly int _n;
        private readonly double _bias, _mae, _rmse, _r, _nse;

        /// <summary>Pairs holding NaN are left out.</summary>
        public ModelPerformance(double[] observed, double[] simulated)
        {
            List<double> o = new List<double>(), s = new List<double>();
            for (int i = 0; i < observed.Length; i++)
                if (!double.IsNaN(observed[i]) && !double.IsNaN(simulated[i])) { o.Add(observed[i]); s.Add(simulated[i]); }
            _n = o.Count;
            double mo = o.Average(), ms = s.Average(), soo = 0, sss = 0, sos = 0, sae = 0, sse = 0;
            for (int i = 0; i < _n; i++)
            {
                double dO = o[i] - mo, dS = s[i] - ms, e = s[i] - o[i];
                soo += dO * dO; sss += dS * dS; sos += dO * dS; sae += Math.Abs(e); sse += e * e;
            }
            _bias = ms - mo;
            _mae = sae / _n;
            _rmse = Math.Sqrt(sse / _n);
            _r = sos / Math.Sqrt(soo * sss);
            _nse = 1 - sse / soo;
        }

        /// <summary>N, mean error (simulated minus observed), mean absolute error, root mean square error, correlation, Nash-Sutcliffe efficiency.</summary>
        public static string SingleLineStringHeader(string delimiter)
        {
            return string.Join(delimiter, new string[] { "N", "Bias", "MAE", "RMSE", "R", "NSE" });
        }

        public string ToSingleLineString(string delimiter)
        {
            return string.Join(delimiter, Array.ConvertAll(new double[] { _n, _bias, _mae, _rmse, _r, _nse },
                v => v.ToString(CultureInfo.InvariantCulture)));
        }
    }
}
