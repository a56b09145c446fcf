/*
 * Reports script parse errors: recognition exceptions with token names, or plain messages.
 */
namespace DALLEDEX.T4Chart.Scripting {
    using Antlr.Runtime;

    interface IScriptErrorReporter {
        void DisplayRecognitionError(string[] tokenNames, RecognitionException ex);
        void EmitErrorMessage(string msg);
    }
}
