/*
 * Carries a single read-only message string for a panic event.
 */
namespace DALLEDEX.T4Grid;

public class PanicEventArgs : System.EventArgs
{
    public readonly string Message;

    internal PanicEventArgs(string message)
    {
        Message = message;
    }
}
