// Stand-in for the host program's SDK (namespace SMath.Manager): terms, the text-to-terms converter,
// profiles and the plug-in interfaces. Written from the plug-ins' calls; the host itself is not here.
using System;
using System.Collections.Generic;

namespace SMath.Manager
{
    public enum TermType { Operand, Operator, Function, Text }
    public enum FunctionSections { None }
    public enum ArgumentSections { Scalar, Matrix, String }

    /// <summary>One item of an expression in postfix order: operands, then the operator or function that takes them.</summary>
    public class Term
    {
        public string Text { get; }
        public TermType Type { get; }
        public int ArgsCount { get; }

        public Term(string text, TermType type, int argsCount)
        {
            Text = text;
            Type = type;
            ArgsCount = argsCount;
        }
    }

    public class ArgumentInfo
    {
        /// <summary>
        /// The section argument is dropped here, while the host's ArgumentInfo keeps it to describe
        /// what kind of argument a function takes.
        /// </summary>
        public ArgumentInfo(ArgumentSections section) { }
    }

    public class TermInfo
    {
        public string Text { get; }

        /// <summary>
        /// Only the text is stored here, while the host's TermInfo also keeps the type, info text,
        /// section, call flag and argument list that describe the term to the user.
        /// </summary>
        public TermInfo(string text, TermType type, string info, FunctionSections section, bool canBeCalled, params ArgumentInfo[] arguments)
        {
            Text = text;
        }
    }

    /// <summary>
    /// Reads host text into postfix terms: numbers with '.', ',' between arguments, + - * / ^, unary minus,
    /// ( ) and { } for grouping, "strings", 'unit names, variables and function calls f(a,b).
    /// </summary>
    public static class TermsConverter
    {
        public static Term[] ToTerms(string text)
        {
            var reader = new Reader(text ?? "");
            var output = new List<Term>();
            if (reader.Peek() != '\0')
            {
                reader.Sum(output);
                if (reader.Peek() != '\0') throw reader.Error();
            }
            return output.ToArray();
        }

        class Reader
        {
            readonly string text;
            int pos;

            public Reader(string text) { this.text = text; }

            public char Peek()
            {
                while (pos < text.Length && char.IsWhiteSpace(text[pos])) pos++;
                return pos < text.Length ? text[pos] : '\0';
            }

            public Exception Error() => new FormatException("Cannot read \"" + text + "\" at position " + (pos + 1));

            void Expect(char c)
            {
                if (Peek() != c) throw Error();
                pos++;
            }

            public void Sum(List<Term> output) => Operations(output, "+-", Product);
            void Product(List<Term> output) => Operations(output, "*/", Unary);

            /// <summary>Operands joined left to right by any of the operators.</summary>
            void Operations(List<Term> output, string operators, Action<List<Term>> operand)
            {
                operand(output);
                for (char c = Peek(); operators.IndexOf(c) >= 0; c = Peek())
                {
                    pos++;
                    operand(output);
                    output.Add(new Term(c.ToString(), TermType.Operator, 2));
                }
            }

            void Unary(List<Term> output)
            {
                if (Peek() == '-')
                {
                    pos++;
                    Unary(output);
                    output.Add(new Term("-", TermType.Operator, 1));
                    return;
                }
                Primary(output);
                if (Peek() == '^')
                {
                    pos++;
                    Unary(output);
                    output.Add(new Term("^", TermType.Operator, 2));
                }
            }

            void Primary(List<Term> output)
            {
                char c = Peek();
                int start = pos;
                if (c == '(' || c == '{')
                {
                    pos++;
                    Sum(output);
                    Expect(c == '(' ? ')' : '}');
                }
                else if (c == '"')
                {
                    int end = text.IndexOf('"', pos + 1);
                    if (end < 0) throw Error();
                    pos = end + 1;
                    output.Add(new Term(text.Substring(start, pos - start), TermType.Text, 0));
                }
                else if (char.IsDigit(c) || c == '.')
                {
                    while (pos < text.Length && (char.IsDigit(text[pos]) || text[pos] == '.')) pos++;
                    if (pos < text.Length && (text[pos] == 'E' || text[pos] == 'e'))
                    {
                        pos++;
                        if (pos < text.Length && (text[pos] == '+' || text[pos] == '-')) pos++;
                        while (pos < text.Length && char.IsDigit(text[pos])) pos++;
                    }
                    output.Add(new Term(text.Substring(start, pos - start), TermType.Operand, 0));
                }
                else if (c == '\'' || IsNameChar(c))
                {
                    pos++;
                    while (pos < text.Length && IsNameChar(text[pos])) pos++;
                    string name = text.Substring(start, pos - start);
                    if (name == "'") throw Error();
                    if (c != '\'' && Peek() == '(')
                    {
                        pos++;
                        int count = 0;
                        if (Peek() != ')')
                        {
                            for (Sum(output), count = 1; Peek() == GlobalProfile.ArgumentsSeparatorStandard; count++)
                            {
                                pos++;
                                Sum(output);
                            }
                        }
                        Expect(')');
                        output.Add(new Term(name, TermType.Function, count));
                    }
                    else output.Add(new Term(name, TermType.Operand, 0));
                }
                else throw Error();
            }

            static bool IsNameChar(char c) => char.IsLetterOrDigit(c) || c == '_';
        }
    }

    public static class GlobalProfile
    {
        public static char DecimalSymbolStandard => '.';
        public static char ArgumentsSeparatorStandard => ',';

        /// <summary>A writable folder of the user's for the host's settings and temporary files.</summary>
        public static string SettingsDirectory
        {
            get
            {
                string dir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WorksheetHost");
                System.IO.Directory.CreateDirectory(dir);
                return dir;
            }
        }

        public static ProgramInfo Info { get; } = new ProgramInfo();
    }

    public class ProgramInfo
    {
        public Version Version { get; set; } = new Version(1, 0);
    }

    public class Language
    {
        public string Abbr { get; }
        public Language(string abbr) { Abbr = abbr; }
    }

    public class SessionProfile
    {
        public Language CurrentLanguage { get; set; } = new Language("ENG");
    }

    public interface IPlugin : IDisposable
    {
        void Initialize();
    }

    public interface IPluginHandleEvaluation : IPlugin
    {
        TermInfo[] GetTermsHandled(SessionProfile sessionProfile);
    }
}
