// Plain stand-in for the ASquared library's symbolic math (no registry serves it): an expression
// tree over numbers and named variables with + - * / ^, substitution, value and derivative.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace ASquared.SymbolicMath
{
    public class Symbol
    {
        private enum Op { Num, Var, Add, Sub, Mul, Div, Pow, Neg }

        private readonly Op _op;
        private readonly double _value;
        private readonly string _name;
        private readonly Symbol _a, _b;

        public Symbol(string name) { _op = Op.Var; _name = name; }
        public Symbol(double value) { _op = Op.Num; _value = value; }
        private Symbol(Op op, Symbol a, Symbol b) { _op = op; _a = a; _b = b; }

        public bool IsNumber { get { return _op == Op.Num; } }

        public static implicit operator Symbol(double value) { return new Symbol(value); }
        public static implicit operator Symbol(string name) { return new Symbol(name); }
        public static explicit operator double(Symbol s) { return s.ToDouble(); }

        // A missing (null) term of a sum counts as absent: GetModsimObjectiveFunction may return null.
        public static Symbol operator +(Symbol a, Symbol b) { return a == null ? b : b == null ? a : Make(Op.Add, a, b); }
        public static Symbol operator -(Symbol a, Symbol b) { return Make(Op.Sub, a, b); }
        public static Symbol operator *(Symbol a, Symbol b) { return Make(Op.Mul, a, b); }
        public static Symbol operator /(Symbol a, Symbol b) { return Make(Op.Div, a, b); }
        public static Symbol operator ^(Symbol a, Symbol b) { return Make(Op.Pow, a, b); }
        public static Symbol operator -(Symbol a) { return Make(Op.Neg, a, null); }
        // Text joined with a Symbol stays text (rather than becoming a variable named by the text).
        public static string operator +(string text, Symbol a) { return text + a.ToString(); }
        public static string operator +(Symbol a, string text) { return a.ToString() + text; }

        // Builds a node, folding constant sub-expressions and the plain identities (x+0, x*1, x*0, x^1).
        private static Symbol Make(Op op, Symbol a, Symbol b)
        {
            if (a.IsNumber && (b == null || b.IsNumber))
                return new Symbol(Apply(op, a._value, b == null ? 0 : b._value));
            switch (op)
            {
                case Op.Add:
                    if (b._op == Op.Neg) return a - b._a;
                    if (Is(a, 0)) return b;
                    if (Is(b, 0)) return a;
                    break;
                case Op.Sub:
                    if (b._op == Op.Neg) return a + b._a;
                    if (Is(b, 0)) return a;
                    if (Is(a, 0)) return -b;
                    break;
                case Op.Mul:
                    if (Is(a, 0) || Is(b, 0)) return new Symbol(0.0);
                    if (Is(a, 1)) return b;
                    if (Is(b, 1)) return a;
                    break;
                case Op.Div:
                    if (Is(a, 0)) return new Symbol(0.0);
                    if (Is(b, 1)) return a;
                    break;
                case Op.Pow:
                    if (Is(b, 0)) return new Symbol(1.0);
                    if (Is(b, 1)) return a;
                    break;
            }
            return new Symbol(op, a, b);
        }

        private static bool Is(Symbol s, double v) { return s != null && s.IsNumber && s._value == v; }

        private static double Apply(Op op, double a, double b)
        {
            switch (op)
            {
                case Op.Add: return a + b;
                case Op.Sub: return a - b;
                case Op.Mul: return a * b;
                case Op.Div: return a / b;
                case Op.Pow: return Math.Pow(a, b);
                default: return -a;
            }
        }

        /// <summary>Distinct variable names in order of first appearance.</summary>
        public List<string> Variables()
        {
            List<string> list = new List<string>();
            CollectVariables(list);
            return list;
        }

        private void CollectVariables(List<string> list)
        {
            if (_op == Op.Var) { if (!list.Contains(_name)) list.Add(_name); }
            else if (_op != Op.Num)
            {
                _a.CollectVariables(list);
                if (_b != null) _b.CollectVariables(list);
            }
        }

        public Symbol Subs(string name, Symbol value)
        {
            return Subs(delegate(string n) { return n == name ? value : null; });
        }

        public Symbol Subs(string[] names, double[] values)
        {
            Dictionary<string, double> map = new Dictionary<string, double>();
            for (int i = 0; i < names.Length; i++) map[names[i]] = values[i];
            return Subs(delegate(string n) { double v; return map.TryGetValue(n, out v) ? new Symbol(v) : null; });
        }

        private Symbol Subs(Func<string, Symbol> lookup)
        {
            if (_op == Op.Num) return this;
            if (_op == Op.Var) return lookup(_name) ?? this;
            return Make(_op, _a.Subs(lookup), _b == null ? null : _b.Subs(lookup));
        }

        /// <summary>The value of an expression with no variables left.</summary>
        public double ToDouble()
        {
            if (!IsNumber)
                throw new InvalidOperationException("The expression still holds variables: " + string.Join(", ", Variables().ToArray()));
            return _value;
        }

        public Symbol Derivative(string variable)
        {
            switch (_op)
            {
                case Op.Num: return 0.0;
                case Op.Var: return _name == variable ? 1.0 : 0.0;
                case Op.Add: return _a.Derivative(variable) + _b.Derivative(variable);
                case Op.Sub: return _a.Derivative(variable) - _b.Derivative(variable);
                case Op.Neg: return -_a.Derivative(variable);
                case Op.Mul: return _a.Derivative(variable) * _b + _a * _b.Derivative(variable);
                case Op.Div: return (_a.Derivative(variable) * _b - _a * _b.Derivative(variable)) / (_b ^ 2.0);
                default:
                    if (_b.Variables().Contains(variable))
                        throw new NotSupportedException("Derivative of a power with a variable exponent: " + this);
                    return _b * (_a ^ (_b - 1.0)) * _a.Derivative(variable);
            }
        }

        public override string ToString()
        {
            switch (_op)
            {
                case Op.Num: return _value.ToString("R", CultureInfo.InvariantCulture);
                case Op.Var: return _name;
                case Op.Neg: return "-" + Wrap(_a, 3, false);
                default:
                    int p = Precedence;
                    string sign = _op == Op.Add ? " + " : _op == Op.Sub ? " - " : _op == Op.Mul ? "*" : _op == Op.Div ? "/" : "^";
                    return Wrap(_a, p, _op == Op.Pow) + sign + Wrap(_b, p, _op == Op.Sub || _op == Op.Div);
            }
        }

        private int Precedence
        {
            get
            {
                if (_op == Op.Num) return _value < 0 ? 3 : 5;
                return _op == Op.Var ? 5 : _op == Op.Pow ? 4 : _op == Op.Neg ? 3 : _op == Op.Mul || _op == Op.Div ? 2 : 1;
            }
        }

        // Parenthesizes a child that binds looser than its parent (or as loose, on the given side).
        private static string Wrap(Symbol s, int parent, bool strictSide)
        {
            int p = s.Precedence;
            return p < parent || p == parent && strictSide ? "(" + s + ")" : s.ToString();
        }

        public override bool Equals(object obj)
        {
            Symbol s = obj as Symbol;
            return s != null && s.ToString() == ToString();
        }

        public override int GetHashCode() { return ToString().GetHashCode(); }
    }
}
