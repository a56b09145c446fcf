/*
 * Compiles a pivot-point script expression into a delegate evaluated against a PPContext. Text is
 * read case-insensitively, lexed, parsed into a tree and walked by the generated walker, which
 * yields the delegate; any parse error or exception gives null instead. PPContext carries the bar
 * series, the current bar and one delegate per pivot level, and tracks visited tokens so
 * evaluations that loop back on themselves throw instead of recursing forever.
 */
using System;
using System.Collections.Generic;
using Antlr.Runtime;
using Antlr.Runtime.Tree;
using DALLEDEX.T4Chart.ChartData;
namespace DALLEDEX.T4Chart.Studies.PivotPointScript {
    internal static class PivScriptInterp {
        private class CaseInsensitiveStringStream : ANTLRStringStream {
            public CaseInsensitiveStringStream(char[] data, int numberOfActualCharsInArray) : base(data, numberOfActualCharsInArray) { }
            public CaseInsensitiveStringStream() { }
            public CaseInsensitiveStringStream (string input) : base(input) { }

            /// <summary>
            /// Returns lookahead characters upper-cased, so lexing sees every letter as upper case
            /// while the stored text is unchanged. LA(1) is the next char, LA(-1) the previous one,
            /// and anything past the end reads as EOF.
            /// </summary>
            public override int LA(int i) {
                if (i == 0) {
                    return 0; // undefined
                }
                if (i < 0) {
                    i++; // e.g., translate LA(-1) to use offset i=0; then data[p+0-1]
                }
                if ((p + i - 1) < n) {
                    char c = data[p + i - 1];
                    return char.ToUpperInvariant(c);
                }
                return CharStreamConstants.EndOfFile; // eternal EOF
            }
        }

        /// <summary>
        /// Same as the overload below but drops the error flag, so callers can only detect failure
        /// by the null result.
        /// </summary>
        public static Func<PPContext,double?> ParsePPExpression(string expr) {
            bool error = false;
            return ParsePPExpression(expr, out error);
        }

        public static Func<PPContext, double?> ParsePPExpression(string expr, out bool error) {
            error = false;
            try {
                var inputctx = new CaseInsensitiveStringStream(expr);
                var lexer = new PIVSCRIPTLexer(inputctx);
                var tokenstream = new CommonTokenStream(lexer);
                var parser = new PIVSCRIPTParser(tokenstream, expr);
                var rulectx = parser.expression();
                // The walker still runs after reported errors; the flag only decides afterwards
                // whether its delegate is returned.
                foreach (var err in parser.Errors) {
                    Tracing.ErrorTrace("PivScriptInterp.ParsePPExpression(), [{0}] ==> {1}", expr, err);
                    error = true;
                }
                var parsetree = rulectx.Tree;
                var nodestream = new CommonTreeNodeStream(parsetree);
                nodestream.TokenStream = tokenstream;
                var walker = new PIVSCRIPTWalker(nodestream);
                walker.ppexpression();
                return error ? null : walker.PPExpression;
            } catch (Exception ) {
                Tracing.ErrorTrace("PivScriptInterp.ParsePPExpression(), Error parsing expression [{0}]", expr);
                error = true;
                return null;
            }
        }
    }
    internal class PPContext {
        public class InfiniteRecursionException : Exception {
            public static readonly InfiniteRecursionException Instance;
            static InfiniteRecursionException() {
                Instance = new InfiniteRecursionException("Inifinite recursion detected.");
            }
            private InfiniteRecursionException(string message):base(message) { }
        }
        private HashSet<int> mVisited = new HashSet<int>();

        public PPContext(BarDataSeries series) {
            Series = series;
        }
        public BarDataSeries Series { get; private set; }
        public IBarDataPoint CurrentBar { get; set; }
        public Func<PPContext, double?> R4 { get; set; }
        public Func<PPContext, double?> R3 { get; set; }
        public Func<PPContext, double?> R2 { get; set; }
        public Func<PPContext, double?> R1 { get; set; }
        public Func<PPContext, double?> PP { get; set; }
        public Func<PPContext, double?> S1 { get; set; }
        public Func<PPContext, double?> S2 { get; set; }
        public Func<PPContext, double?> S3 { get; set; }
        public Func<PPContext, double?> S4 { get; set; }
        /// <summary>
        /// Marks a token visited without ever unmarking it, so a second visit before Reset throws.
        /// </summary>
        public void Visit(int token) {
            if (mVisited.Contains(token)) {
                throw InfiniteRecursionException.Instance;
            }
            mVisited.Add(token);
        }
        /// <summary>
        /// Guards one evaluation step: the token stays marked while func runs, so if func's
        /// evaluation visits the same token again, e.g. Visit(7, f) where f calls Visit(7, g), the
        /// shared InfiniteRecursionException is thrown; the mark is removed only on normal return.
        /// </summary>
        public double? Visit(int token, Func<double?> func) {
            if (mVisited.Contains(token)) {
                throw InfiniteRecursionException.Instance;
            }
            double? rv = null;
            mVisited.Add(token);
            rv = func();
            mVisited.Remove(token);
            return rv;
        }
        /// <summary>
        /// Clears all marks, including those left by Visit(int) and by a func that threw.
        /// </summary>
        public void Reset() {
            mVisited.Clear();
        }
    }
    /// <summary>
    /// Position and text of one script error: StartCharacter and Length mark the span, ErrorMessage
    /// describes it.
    /// </summary>
    internal sealed class ScriptError {
        public readonly int StartCharacter;
        public readonly int Length;
        public readonly string ErrorMessage;
        public ScriptError(int startChar, int len, string msg) {
            StartCharacter = startChar;
            Length = len;
            ErrorMessage = msg;
        }
        public override string ToString() {
            return string.Format("ScriptError: StartCharacter: {0}, Length: {1}, ErrorMessage: '{2}'", StartCharacter, Length, ErrorMessage);
        }
    }
}
