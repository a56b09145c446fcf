// The TraceListener's high-resolution clock, used by the chart files without a using line.
global using HighResolutionDateTime = DALLEDEX.TraceListener.HighResolutionDateTime;
