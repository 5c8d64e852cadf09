// Replacement for the Microsoft Script Control (MSScriptControl.ScriptControl): Language and Eval only. Eval
// evaluates one VBScript expression: numbers, "strings", + - * / \ ^ Mod &, = <> < > <= >=, Not And Or Xor,
// parentheses and the functions Abs Sqr Log Exp Int Fix Round Sgn Sin Cos Tan Atn CDbl CInt CLng. True is -1.
// A malformed expression or another language throws, as the control raises a script error.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;

namespace MSScriptControl
{
    [ComVisible(true), ProgId("MSScriptControl.ScriptControl")]
    public class ScriptControl
    {
        public string Language { get; set; } = "VBScript";

        public object Eval(string Expression)
        {
            // Only VBScript is accepted here; the real Script Control also runs JScript when
            // Language is set to it.
            if (!string.Equals(Language, "VBScript", StringComparison.OrdinalIgnoreCase))
                throw new NotSupportedException("Script language not supported: " + Language);
            var p = new Parser(Expression ?? "");
            object v = p.ParseOr();
            p.Expect(null);
            return v;
        }

        private sealed class Parser
        {
            private readonly List<string> _t = new List<string>();
            private int _i;

            public Parser(string s)
            {
                int i = 0;
                while (i < s.Length)
                {
                    char c = s[i];
                    if (char.IsWhiteSpace(c)) { i++; continue; }
                    int st = i;
                    if (char.IsDigit(c) || (c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1])))
                    {
                        while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                        if (i < s.Length && (s[i] == 'e' || s[i] == 'E') && i + 1 < s.Length &&
                            (char.IsDigit(s[i + 1]) || ((s[i + 1] == '-' || s[i + 1] == '+') && i + 2 < s.Length && char.IsDigit(s[i + 2]))))
                        { i += 2; while (i < s.Length && char.IsDigit(s[i])) i++; }
                    }
                    else if (char.IsLetter(c) || c == '_') { while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_')) i++; }
                    else if (c == '"')
                    {
                        i++;
                        while (true)
                        {
                            if (i >= s.Length) throw new FormatException("Unterminated string constant");
                            if (s[i] == '"') { if (i + 1 < s.Length && s[i + 1] == '"') { i += 2; continue; } i++; break; }
                            i++;
                        }
                    }
                    else if ((c == '<' || c == '>') && i + 1 < s.Length && (s[i + 1] == '=' || (c == '<' && s[i + 1] == '>'))) i += 2;
                    else if ("+-*/\\^&=<>(),".IndexOf(c) >= 0) i++;
                    else throw new FormatException("Invalid character '" + c + "' in expression");
                    _t.Add(s.Substring(st, i - st));
                }
            }

            private string Peek => _i < _t.Count ? _t[_i] : null;
            private bool Is(string tok) => Peek != null && string.Equals(Peek, tok, StringComparison.OrdinalIgnoreCase);
            public void Expect(string tok)
            {
                if (tok == null ? Peek != null : !Is(tok)) throw new FormatException("Syntax error near '" + (Peek ?? "end") + "'");
                if (tok != null) _i++;
            }

            private static double Num(object v)
            {
                if (v is bool b) return b ? -1 : 0;
                if (v is double d) return d;
                if (v is string s && double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out double r)) return r;
                throw new InvalidCastException("Type mismatch: '" + v + "'");
            }
            private static bool Bool(object v) => Num(v) != 0;
            private static object Vb(bool b) => b;

            public object ParseOr()
            {
                object l = ParseAnd();
                // Or and Xor share one level here and group left to right, while VBScript ranks
                // Xor below Or, so True Xor True Or True gives True here and False in VBScript.
                while (Is("Or") || Is("Xor"))
                {
                    bool x = Is("Xor"); _i++;
                    object r = ParseAnd();
                    l = l is bool || r is bool ? Vb(x ? Bool(l) ^ Bool(r) : Bool(l) || Bool(r))
                                               : (object)(double)(x ? ((long)Num(l) ^ (long)Num(r)) : ((long)Num(l) | (long)Num(r)));
                }
                return l;
            }
            private object ParseAnd()
            {
                object l = ParseNot();
                while (Is("And")) { _i++; object r = ParseNot(); l = l is bool || r is bool ? Vb(Bool(l) && Bool(r)) : (object)(double)((long)Num(l) & (long)Num(r)); }
                return l;
            }
            private object ParseNot()
            {
                if (Is("Not")) { _i++; object v = ParseNot(); return v is bool b ? Vb(!b) : (object)(double)~(long)Num(v); }
                return ParseCompare();
            }
            private object ParseCompare()
            {
                object l = ParseConcat();
                while (Is("=") || Is("<>") || Is("<") || Is(">") || Is("<=") || Is(">="))
                {
                    string op = _t[_i++];
                    object r = ParseConcat();
                    int c = l is string ls && r is string rs ? string.CompareOrdinal(ls, rs) : Num(l).CompareTo(Num(r));
                    l = op == "=" ? c == 0 : op == "<>" ? c != 0 : op == "<" ? c < 0 : op == ">" ? c > 0 : op == "<=" ? c <= 0 : c >= 0;
                }
                return l;
            }
            private object ParseConcat()
            {
                object l = ParseAdd();
                while (Is("&")) { _i++; object r = ParseAdd(); l = Str(l) + Str(r); }
                return l;
            }
            /// <summary>
            /// Numbers become text with the invariant culture here, so the decimal mark is always a
            /// dot, while VBScript follows the system locale.
            /// </summary>
            private static string Str(object v) => v is double d ? d.ToString(CultureInfo.InvariantCulture) : v is bool b ? (b ? "True" : "False") : (string)v;
            private object ParseAdd()
            {
                object l = ParseMod();
                while (Is("+") || Is("-"))
                {
                    bool add = Is("+"); _i++;
                    object r = ParseMod();
                    l = add && l is string && r is string ? (object)((string)l + (string)r) : add ? Num(l) + Num(r) : Num(l) - Num(r);
                }
                return l;
            }
            private object ParseMod()
            {
                object l = ParseIntDiv();
                while (Is("Mod")) { _i++; double r = Math.Round(Num(ParseIntDiv())); if (r == 0) throw new DivideByZeroException(); l = (double)((long)Math.Round(Num(l)) % (long)r); }
                return l;
            }
            private object ParseIntDiv()
            {
                object l = ParseMul();
                while (Is("\\")) { _i++; double r = Math.Round(Num(ParseMul())); if (r == 0) throw new DivideByZeroException(); l = (double)((long)Math.Round(Num(l)) / (long)r); }
                return l;
            }
            private object ParseMul()
            {
                object l = ParseUnary();
                while (Is("*") || Is("/"))
                {
                    bool mul = Is("*"); _i++;
                    double r = Num(ParseUnary());
                    if (!mul && r == 0) throw new DivideByZeroException("Division by zero");
                    l = mul ? Num(l) * r : Num(l) / r;
                }
                return l;
            }
            private object ParseUnary()
            {
                if (Is("-")) { _i++; return -Num(ParseUnary()); }
                if (Is("+")) { _i++; return Num(ParseUnary()); }
                return ParsePow();
            }
            private object ParsePow()
            {
                object l = ParseAtom();
                while (Is("^")) { _i++; object r = Is("-") || Is("+") ? ParseUnary() : ParseAtom(); l = Math.Pow(Num(l), Num(r)); }
                return l;
            }
            private object ParseAtom()
            {
                string t = Peek ?? throw new FormatException("Expected expression");
                _i++;
                if (t == "(") { object v = ParseOr(); Expect(")"); return v; }
                if (t[0] == '"') return t.Substring(1, t.Length - 2).Replace("\"\"", "\"");
                // Every number here is a double, literals included, where VBScript gives whole
                // literals such as 2 an Integer or Long subtype.
                if (char.IsDigit(t[0]) || t[0] == '.') return double.Parse(t, NumberStyles.Float, CultureInfo.InvariantCulture);
                if (string.Equals(t, "True", StringComparison.OrdinalIgnoreCase)) return true;
                if (string.Equals(t, "False", StringComparison.OrdinalIgnoreCase)) return false;
                if (!Is("(")) throw new FormatException("Variable is undefined: '" + t + "'");
                _i++;
                double a = Num(ParseOr());
                double b = 0;
                bool two = false;
                if (Is(",")) { _i++; b = Num(ParseOr()); two = true; }
                Expect(")");
                switch (t.ToUpperInvariant())
                {
                    case "ABS": return Math.Abs(a);
                    case "SQR": if (a < 0) throw new ArgumentException("Invalid procedure call"); return Math.Sqrt(a);
                    case "LOG": if (a <= 0) throw new ArgumentException("Invalid procedure call"); return Math.Log(a);
                    case "EXP": return Math.Exp(a);
                    case "INT": return Math.Floor(a);
                    case "FIX": return Math.Truncate(a);
                    case "ROUND": return Math.Round(a, two ? (int)b : 0, MidpointRounding.ToEven);
                    case "SGN": return (double)Math.Sign(a);
                    case "SIN": return Math.Sin(a);
                    case "COS": return Math.Cos(a);
                    case "TAN": return Math.Tan(a);
                    case "ATN": return Math.Atan(a);
                    case "CDBL": return a;
                    // CInt and CLng give a double here with no range check, so CInt(40000) returns
                    // 40000 where VBScript raises an overflow.
                    case "CINT": case "CLNG": return Math.Round(a, MidpointRounding.ToEven);
                }
                throw new FormatException("Type mismatch: '" + t + "'");
            }
        }
    }
}
