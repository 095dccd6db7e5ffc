// Plain stand-in for the ASquared library's linear modeling pieces (no registry serves it): a
// mapper from a model to named inputs, a linear model over them, and a pair of bounds.
//
// Files of the LinearModeler (lines starting with the comment prefix and blank lines are skipped;
// fields are separated by commas or tabs):
//   weights file: a header naming the inputs (mapper variables, data-file columns, or "Intercept"
//                 for the constant), then one line of coefficients per output, in header order.
//   data file:    a header naming columns, then one line per sample (row k is sample index k),
//                 giving the inputs that the mapper does not.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using ASquared.SymbolicMath;

namespace ASquared.ModelOptimization
{
    /// <summary>Maps the current state of a model to named inputs, as numbers and as symbols.</summary>
    public interface LinearMapper
    {
        int SampleIndex { get; }
        string[] Variables { get; }
        Symbol[] Symbols { get; }
        double[] Values { get; }
    }

    public class LinearModeler
    {
        private readonly LinearMapper _mapper;
        private readonly string[] _inputs;
        private readonly List<double[]> _weights;
        private readonly string[] _dataColumns;
        private readonly List<double[]> _data;
        private string _currSymX = "", _currSymY = "";
        private double _currEval;

        public LinearModeler(string weightsFile, string dataFile, LinearMapper mapper, string commentPrefix)
        {
            _mapper = mapper;
            _weights = ReadTable(weightsFile, commentPrefix, out _inputs);
            _data = ReadTable(dataFile, commentPrefix, out _dataColumns);
        }

        public LinearMapper Mapper { get { return _mapper; } }
        /// <summary>The inputs of the last evaluation, as text.</summary>
        public string CurrSymX { get { return _currSymX; } }
        /// <summary>The output of the last evaluation, as text.</summary>
        public string CurrSymY { get { return _currSymY; } }
        /// <summary>The value of the last numeric evaluation.</summary>
        public double CurrEval { get { return _currEval; } }

        public double EvaluateCurrent(int output)
        {
            _currEval = GetCurrent(output, false).ToDouble();
            return _currEval;
        }

        /// <summary>The output for the current sample: over the mapper's symbols when symbolic, else a number.</summary>
        public Symbol GetCurrent(int output, bool symbolic)
        {
            string[] names = _mapper.Variables;
            Symbol[] symbols = symbolic ? _mapper.Symbols : null;
            double[] values = _mapper.Values;
            double[] w = _weights[output];
            Symbol y = 0.0;
            string[] xs = new string[_inputs.Length];
            for (int k = 0; k < _inputs.Length; k++)
            {
                int i = Array.IndexOf(names, _inputs[k]);
                Symbol x;
                if (_inputs[k].Equals("Intercept", StringComparison.OrdinalIgnoreCase)) x = 1.0;
                else if (i >= 0) x = symbolic ? symbols[i] : values[i];
                else x = _data[_mapper.SampleIndex][Array.IndexOf(_dataColumns, _inputs[k])];
                xs[k] = _inputs[k] + "=" + x.ToString();
                y += w[k] * x;
            }
            _currSymX = string.Join("; ", xs);
            _currSymY = y.ToString();
            return y;
        }

        private static List<double[]> ReadTable(string file, string commentPrefix, out string[] header)
        {
            header = null;
            List<double[]> rows = new List<double[]>();
            foreach (string line in File.ReadAllLines(file))
            {
                if (line.Trim() == "" || (commentPrefix != "" && line.TrimStart().StartsWith(commentPrefix))) continue;
                string[] fields = line.Split(',', '\t');
                if (header == null) header = Array.ConvertAll(fields, s => s.Trim());
                else rows.Add(Array.ConvertAll(fields, s => double.Parse(s, CultureInfo.InvariantCulture)));
            }
            return rows;
        }
    }

    /// <summary>A range [Lower, Upper]; its text form is "[lower,upper]".</summary>
    public class Bounds
    {
        private readonly double _lower, _upper;

        public Bounds(double lower, double upper) { _lower = lower; _upper = upper; }

        public bool IsOutsideBounds(double value) { return value < _lower || value > _upper; }

        public double ClosestBoundedValue(double value) { return Math.Min(Math.Max(value, _lower), _upper); }

        public override string ToString()
        {
            return "[" + _lower.ToString("R", CultureInfo.InvariantCulture) + "," + _upper.ToString("R", CultureInfo.InvariantCulture) + "]";
        }

        public static Bounds FromString(string s)
        {
            string[] parts = s.Trim().TrimStart('[').TrimEnd(']').Split(',');
            return new Bounds(double.Parse(parts[0], CultureInfo.InvariantCulture), double.Parse(parts[1], CultureInfo.InvariantCulture));
        }
    }
}
