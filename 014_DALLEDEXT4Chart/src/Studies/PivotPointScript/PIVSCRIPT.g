/*
 * PIVSCRIPT: custom pivot-point formulas (lexer and parser; the walker is PIVSCRIPTWalker.g).
 * The lexer sees upper-cased characters (PivScriptInterp's CaseInsensitiveStringStream).
 *
 *   expression := term (('+' | '-') term)*
 *   term       := factor (('*' | '/') factor)*
 *   factor     := '-' factor | number | '(' expression ')' | price ['[' n ']'] | RANGE | level
 *   price      := O | OPEN | H | HIGH | L | LOW | C | CLOSE   (of the source bar; [n]: n bars before it)
 *   RANGE      := HIGH - LOW of the source bar
 *   level      := PP | R1 .. R4 | S1 .. S4                   (another level's formula)
 *
 * Regenerate (Debian package antlr3): see README.md, "Scripting grammars".
 */
grammar PIVSCRIPT;

options {
    language = CSharp3;
    output = AST;
    ASTLabelType = CommonTree;
}

tokens {
    NEG;
    PRICE;
}

@lexer::namespace { DALLEDEX.T4Chart.Studies.PivotPointScript }
@parser::namespace { DALLEDEX.T4Chart.Studies.PivotPointScript }
@lexer::modifier { internal }
@parser::modifier { internal }

@lexer::members {
    private readonly List<string> mErrors = new List<string>();

    /// <summary>
    /// The lexer's error messages (characters it could not read).
    /// </summary>
    public IList<string> Errors { get { return mErrors; } }

    public override void DisplayRecognitionError(string[] tokenNames, RecognitionException e)
    {
        mErrors.Add(GetErrorHeader(e) + " " + GetErrorMessage(e, tokenNames));
    }
}

@parser::members {
    private readonly string mExpression;
    private readonly List<string> mErrors = new List<string>();

    public PIVSCRIPTParser(ITokenStream input, string expr)
        : this(input)
    {
        mExpression = expr;
    }

    /// <summary>
    /// The syntax errors found, each with its position in the formula; the lexer's errors (the
    /// token source's, when it is a PIVSCRIPTLexer) are included.
    /// </summary>
    public IList<string> Errors
    {
        get
        {
            var all = new List<string>();
            var lexer = TokenStream.TokenSource as PIVSCRIPTLexer;
            if (lexer != null)
                all.AddRange(lexer.Errors);
            all.AddRange(mErrors);
            return all;
        }
    }

    public override void DisplayRecognitionError(string[] tokenNames, RecognitionException e)
    {
        mErrors.Add(string.Format("[{0}] {1} {2}", mExpression, GetErrorHeader(e), GetErrorMessage(e, tokenNames)));
    }
}

public expression
    : sum EOF!
    ;

sum
    : term ((PLUS^ | MINUS^) term)*
    ;

term
    : factor ((STAR^ | SLASH^) factor)*
    ;

factor
    : MINUS factor -> ^(NEG factor)
    | NUMBER
    | LPAREN sum RPAREN -> sum
    | PRICEFIELD (LBRACK NUMBER RBRACK)? -> ^(PRICE PRICEFIELD NUMBER?)
    | RANGE
    | LEVEL
    ;

PRICEFIELD : 'OPEN' | 'HIGH' | 'LOW' | 'CLOSE' | 'O' | 'H' | 'L' | 'C' ;
RANGE      : 'RANGE' ;
LEVEL      : 'PP' | 'R1' | 'R2' | 'R3' | 'R4' | 'S1' | 'S2' | 'S3' | 'S4' ;
NUMBER     : ('0'..'9')+ ('.' ('0'..'9')*)? | '.' ('0'..'9')+ ;
PLUS       : '+' ;
MINUS      : '-' ;
STAR       : '*' ;
SLASH      : '/' ;
LPAREN     : '(' ;
RPAREN     : ')' ;
LBRACK     : '[' ;
RBRACK     : ']' ;
WS         : (' ' | '\t' | '\r' | '\n')+ { $channel = Hidden; } ;
