// Stand-in for the host program's SDK (namespace SMath.Math.Numeric): the values an evaluation gives,
// with their text forms as the host writes them. Written from the plug-ins' calls.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace SMath.Math.Numeric
{
    /// <summary>The result of an evaluation; obj holds the value.</summary>
    public class TNumber
    {
        public TValue obj { get; }
        public TNumber(TValue value) { obj = value; }
        public override string ToString() => obj.ToString();
    }

    /// <summary>A value: a scalar with units, a matrix, a system or a string.</summary>
    public abstract class TValue
    {
        public virtual Units Units => Units.None;
        public virtual double ToDouble() => throw new InvalidCastException(ToString() + " is not a number");
    }

    /// <summary>A number in SI base units.</summary>
    public class TScalar : TValue
    {
        public double Value { get; }
        readonly Units units;

        public TScalar(double value, Units units)
        {
            Value = value;
            this.units = units;
        }

        public override Units Units => units;
        public override double ToDouble() => Value;

        public override string ToString()
        {
            string number = Value.ToString("R", CultureInfo.InvariantCulture);
            return units.IsNone ? number : number + "*" + units;
        }
    }

    public class TText : TValue
    {
        public string Text { get; }
        public TText(string text) { Text = text; }
        public override string ToString() => "\"" + Text + "\"";
    }

    /// <summary>A matrix, its items row by row; written mat(items,rows,cols).</summary>
    public class TMatrix : TValue
    {
        public int Rows { get; }
        public int Cols { get; }
        public TValue[] Items { get; }

        public TMatrix(TValue[] items, int rows, int cols)
        {
            if (rows < 1 || cols < 1 || items.Length != rows * cols)
                throw new ArgumentException("Matrix of " + rows + "x" + cols + " cannot hold " + items.Length + " items");
            Items = items;
            Rows = rows;
            Cols = cols;
        }

        protected virtual string Name => "mat";

        public override string ToString() =>
            Name + "(" + string.Join(",", Items.Select(i => i.ToString())) + "," + Rows + "," + Cols + ")";
    }

    /// <summary>A system of items in one column; written sys(items,n,1).</summary>
    public class TSystem : TMatrix
    {
        public TSystem(TValue[] items, int rows, int cols) : base(items, rows, cols)
        {
            if (cols != 1) throw new ArgumentException("A system has one column");
        }

        protected override string Name => "sys";
    }

    /// <summary>Powers of the base units kg, m and s.</summary>
    public struct Units : IEquatable<Units>
    {
        public readonly int Kg, M, S;

        public Units(int kg, int m, int s)
        {
            Kg = kg;
            M = m;
            S = s;
        }

        public static readonly Units None = new Units(0, 0, 0);
        public bool IsNone => Kg == 0 && M == 0 && S == 0;

        public static Units operator *(Units a, Units b) => new Units(a.Kg + b.Kg, a.M + b.M, a.S + b.S);
        public static Units operator /(Units a, Units b) => new Units(a.Kg - b.Kg, a.M - b.M, a.S - b.S);
        public Units Pow(int n) => new Units(Kg * n, M * n, S * n);
        public bool Equals(Units other) => Kg == other.Kg && M == other.M && S == other.S;
        public override bool Equals(object obj) => obj is Units u && Equals(u);
        public override int GetHashCode() => (Kg * 31 + M) * 31 + S;

        /// <summary>Numerator, then '/' and the denominator; a denominator of several factors in braces.</summary>
        public override string ToString()
        {
            var up = new List<string>();
            var down = new List<string>();
            Add("'kg", Kg, up, down);
            Add("'m", M, up, down);
            Add("'s", S, up, down);
            string text = up.Count == 0 ? "1" : string.Join("*", up);
            if (down.Count == 1) text += "/" + down[0];
            else if (down.Count > 1) text += "/{" + string.Join("*", down) + "}";
            return text;
        }

        static void Add(string name, int power, List<string> up, List<string> down)
        {
            if (power == 0) return;
            int p = System.Math.Abs(power);
            (power > 0 ? up : down).Add(p == 1 ? name : name + "^" + p);
        }
    }
}
