// HighResolutionDateTime is in the trace listener part (DALLEDEX.TraceListener); the files use it
// without a using.
global using HighResolutionDateTime = DALLEDEX.TraceListener.HighResolutionDateTime;
