/*
 * PIVSCRIPTWalker: turns a parsed pivot formula into System.Func<PPContext, double?> (PPExpression).
 * A missing bar or level gives null; a level that reaches itself again throws
 * PPContext.InfiniteRecursionException (PPContext.Visit).
 *
 * Regenerate (Debian package antlr3): see README.md, "Scripting grammars".
 */
tree grammar PIVSCRIPTWalker;

options {
    language = CSharp3;
    tokenVocab = PIVSCRIPT;
    ASTLabelType = CommonTree;
}

@namespace { DALLEDEX.T4Chart.Studies.PivotPointScript }
@modifier { internal }

@header {
using System;
using System.Globalization;
using DALLEDEX.T4Chart.ChartData;
}

@members {
    /// <summary>
    /// The formula as a function of the evaluation context, set by ppexpression().
    /// </summary>
    public System.Func<PPContext, double?> PPExpression { get; private set; }

    private static System.Func<PPContext, double?> Binary(System.Func<PPContext, double?> a, System.Func<PPContext, double?> b, System.Func<double, double, double> op)
    {
        return ctx =>
        {
            double? x = a(ctx), y = b(ctx);
            if (!x.HasValue || !y.HasValue)
                return null;
            return op(x.Value, y.Value);
        };
    }

    /// <summary>
    /// The source bar, or the bar n before it in the context's series.
    /// </summary>
    private static IBarDataPoint Bar(PPContext ctx, int n)
    {
        if (ctx.CurrentBar == null)
            return null;
        if (n == 0)
            return ctx.CurrentBar;
        int i = ctx.Series.IndexOf(ctx.CurrentBar) - n;
        return i >= 0 && i < ctx.Series.Count ? ctx.Series[i] : null;
    }

    private static System.Func<PPContext, double?> Price(string field, int n)
    {
        switch (field.ToUpperInvariant())
        {
            case "O":
            case "OPEN":
                return ctx => { var b = Bar(ctx, n); return b != null ? b.Open : (double?)null; };
            case "H":
            case "HIGH":
                return ctx => { var b = Bar(ctx, n); return b != null ? b.High : (double?)null; };
            case "L":
            case "LOW":
                return ctx => { var b = Bar(ctx, n); return b != null ? b.Low : (double?)null; };
            default:
                return ctx => { var b = Bar(ctx, n); return b != null ? b.Close : (double?)null; };
        }
    }

    private static System.Func<PPContext, double?> Level(string name)
    {
        // the level's own number marks it while it is evaluated
        int mark;
        System.Func<PPContext, System.Func<PPContext, double?>> get;
        switch (name.ToUpperInvariant())
        {
            case "R4": mark = 4; get = c => c.R4; break;
            case "R3": mark = 3; get = c => c.R3; break;
            case "R2": mark = 2; get = c => c.R2; break;
            case "R1": mark = 1; get = c => c.R1; break;
            case "S1": mark = -1; get = c => c.S1; break;
            case "S2": mark = -2; get = c => c.S2; break;
            case "S3": mark = -3; get = c => c.S3; break;
            case "S4": mark = -4; get = c => c.S4; break;
            default: mark = 0; get = c => c.PP; break;
        }
        return ctx =>
        {
            var f = get(ctx);
            if (f == null)
                return null;
            return ctx.Visit(mark, () => f(ctx));
        };
    }

    private static double Number(string text)
    {
        return double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
    }
}

public ppexpression
    : e=expr { PPExpression = $e.value; }
    ;

expr returns [System.Func<PPContext, double?> value]
    : ^(PLUS a=expr b=expr) { $value = Binary($a.value, $b.value, (x, y) => x + y); }
    | ^(MINUS a=expr b=expr) { $value = Binary($a.value, $b.value, (x, y) => x - y); }
    | ^(STAR a=expr b=expr) { $value = Binary($a.value, $b.value, (x, y) => x * y); }
    | ^(SLASH a=expr b=expr) { $value = Binary($a.value, $b.value, (x, y) => x / y); }
    | ^(NEG a=expr) { var inner = $a.value; $value = ctx => -inner(ctx); }
    | n=NUMBER { double v = Number($n.text); $value = ctx => v; }
    | ^(PRICE f=PRICEFIELD (k=NUMBER)?) { $value = Price($f.text, $k != null ? (int)Number($k.text) : 0); }
    | RANGE { $value = ctx => { var b = Bar(ctx, 0); return b != null ? b.High - b.Low : (double?)null; }; }
    | l=LEVEL { $value = Level($l.text); }
    ;
