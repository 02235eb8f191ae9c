// Stand-in for the host program's SDK (namespaces SMath.Math and SMath.Math.Symbolic): the worksheet's
// store of definitions, entries and the numeric evaluation of postfix terms, with the plug-ins' functions.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using SMath.Manager;
using SMath.Math.Numeric;
using SMath.Math.Symbolic;

namespace SMath.Math
{
    public interface IPluginLowLevelEvaluation : IPlugin
    {
        bool ExpressionEvaluation(Term root, Term[][] args, ref Store context, ref Term[] result);
    }

    /// <summary>An expression held as postfix terms.</summary>
    public class Entry
    {
        public Term[] Terms { get; }

        public Entry(string text) { Terms = TermsConverter.ToTerms(text); }
        Entry(Term[] terms) { Terms = terms; }

        public static Entry Create(Term[] terms) => new Entry(terms ?? new Term[0]);
    }

    /// <summary>The worksheet's definitions; each is evaluated once, when first read.</summary>
    public class Store
    {
        readonly Dictionary<string, Term[]> definitions = new Dictionary<string, Term[]>();
        readonly Dictionary<string, TNumber> values = new Dictionary<string, TNumber>();

        public void AddDefinition(Entry name, Entry value)
        {
            if (name.Terms.Length != 1 || name.Terms[0].Type != TermType.Operand || !char.IsLetter(name.Terms[0].Text[0]))
                throw new ArgumentException("A definition needs a variable name");
            definitions[name.Terms[0].Text] = value.Terms;
            values.Remove(name.Terms[0].Text);
        }

        internal TNumber Read(string name)
        {
            if (values.TryGetValue(name, out TNumber value)) return value;
            if (!definitions.TryGetValue(name, out Term[] terms)) throw new KeyNotFoundException("Variable '" + name + "' is not defined");
            Store self = this;
            return values[name] = Evaluator.Evaluate(terms, ref self);
        }
    }

    public static class Computation
    {
        /// <summary>The host's table of plug-in functions, filled from each plug-in's GetTermsHandled.</summary>
        static readonly Dictionary<string, IPluginLowLevelEvaluation> functions = new Dictionary<string, IPluginLowLevelEvaluation>();

        public static void RegisterFunctions(IPluginLowLevelEvaluation plugin, TermInfo[] terms)
        {
            foreach (TermInfo term in terms) functions[term.Text] = plugin;
        }

        internal static IPluginLowLevelEvaluation FindFunction(string name) =>
            functions.TryGetValue(name, out IPluginLowLevelEvaluation plugin) ? plugin : null;

        public static TNumber NumericCalculation(Term[] terms, Store store) => Evaluator.Evaluate(terms, ref store);
        public static TNumber NumericCalculation(Entry entry, Store store) => Evaluator.Evaluate(entry.Terms, ref store);
    }
}

namespace SMath.Math.Symbolic
{
    /// <summary>Evaluates postfix terms: the postfix list is read back into a tree, then computed.</summary>
    static class Evaluator
    {
        class Node
        {
            public Term Term;
            public Node[] Args;
            public int Start, End;
        }

        public static TNumber Evaluate(Term[] terms, ref Store store)
        {
            var stack = new Stack<Node>();
            for (int i = 0; i < terms.Length; i++)
            {
                var node = new Node { Term = terms[i], Args = new Node[terms[i].ArgsCount], End = i, Start = i };
                if (stack.Count < node.Args.Length) throw new FormatException("Too few operands for " + terms[i].Text);
                for (int a = node.Args.Length - 1; a >= 0; a--) node.Args[a] = stack.Pop();
                if (node.Args.Length > 0) node.Start = node.Args[0].Start;
                stack.Push(node);
            }
            if (stack.Count != 1) throw new FormatException("Not one expression");
            return new TNumber(Compute(stack.Pop(), terms, ref store));
        }

        static TValue Compute(Node node, Term[] terms, ref Store store)
        {
            Term term = node.Term;
            switch (term.Type)
            {
                case TermType.Text:
                    return new TText(term.Text.Substring(1, term.Text.Length - 2));
                case TermType.Operand:
                    if (term.Text[0] == '\'') return UnitValue(term.Text.Substring(1));
                    if (char.IsDigit(term.Text[0]) || term.Text[0] == '.')
                        return new TScalar(double.Parse(term.Text, NumberStyles.Float, CultureInfo.InvariantCulture), Units.None);
                    return store.Read(term.Text).obj;
            }
            TValue[] all = new TValue[node.Args.Length];
            if (term.Type == TermType.Operator || term.Text == "mat" || term.Text == "sys")
                for (int i = 0; i < all.Length; i++) all[i] = Compute(node.Args[i], terms, ref store);
            if (term.Type == TermType.Operator) return Operate(term.Text, all);
            if (term.Text == "mat" || term.Text == "sys")
            {
                if (all.Length < 3) throw new ArgumentException(term.Text + " needs items, rows and cols");
                int rows = (int)all[all.Length - 2].ToDouble(), cols = (int)all[all.Length - 1].ToDouble();
                TValue[] items = all.Take(all.Length - 2).ToArray();
                return term.Text == "mat" ? new TMatrix(items, rows, cols) : new TSystem(items, rows, cols);
            }
            IPluginLowLevelEvaluation plugin = Computation.FindFunction(term.Text);
            if (plugin == null) throw new MissingMethodException("Unknown function " + term.Text);
            Term[][] args = node.Args.Select(a => terms.Skip(a.Start).Take(a.End - a.Start + 1).ToArray()).ToArray();
            Term[] result = null;
            if (!plugin.ExpressionEvaluation(term, args, ref store, ref result))
                throw new MissingMethodException("Function " + term.Text + " does not take " + args.Length + " arguments");
            return Evaluate(result, ref store).obj;
        }

        static TValue Operate(string op, TValue[] v)
        {
            var a = v[0] as TScalar ?? throw new InvalidOperationException("Arithmetic needs numbers: " + v[0]);
            if (v.Length == 1) return new TScalar(-a.Value, a.Units);
            var b = v[1] as TScalar ?? throw new InvalidOperationException("Arithmetic needs numbers: " + v[1]);
            switch (op)
            {
                case "+":
                case "-":
                    if (!a.Units.Equals(b.Units)) throw new InvalidOperationException("Units do not match: " + a + " " + op + " " + b);
                    return new TScalar(op == "+" ? a.Value + b.Value : a.Value - b.Value, a.Units);
                case "*": return new TScalar(a.Value * b.Value, a.Units * b.Units);
                case "/": return new TScalar(a.Value / b.Value, a.Units / b.Units);
                default:
                    if (!b.Units.IsNone) throw new InvalidOperationException("An exponent has no units");
                    if (a.Units.IsNone) return new TScalar(System.Math.Pow(a.Value, b.Value), Units.None);
                    int n = (int)b.Value;
                    if (n != b.Value) throw new InvalidOperationException("Units take whole powers");
                    return new TScalar(System.Math.Pow(a.Value, n), a.Units.Pow(n));
            }
        }

        static readonly Units Newton = new Units(1, 1, -2), Pascal = new Units(1, -1, -2);
        const double Pound = 4.4482216152605, Inch = 0.0254;

        /// <summary>The known units, each in SI base units.</summary>
        static TValue UnitValue(string name)
        {
            switch (name)
            {
                case "m": return new TScalar(1, new Units(0, 1, 0));
                case "ft": return new TScalar(0.3048, new Units(0, 1, 0));
                case "in": return new TScalar(Inch, new Units(0, 1, 0));
                case "kg": return new TScalar(1, new Units(1, 0, 0));
                case "s": return new TScalar(1, new Units(0, 0, 1));
                case "N": return new TScalar(1, Newton);
                case "kN": return new TScalar(1000, Newton);
                case "lbf": return new TScalar(Pound, Newton);
                case "kip": return new TScalar(1000 * Pound, Newton);
                case "Pa": return new TScalar(1, Pascal);
                case "psi": return new TScalar(Pound / (Inch * Inch), Pascal);
                case "ksi": return new TScalar(1000 * Pound / (Inch * Inch), Pascal);
            }
            throw new KeyNotFoundException("Unknown unit '" + name);
        }
    }
}
