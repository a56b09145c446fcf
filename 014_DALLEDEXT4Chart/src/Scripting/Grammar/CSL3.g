/*
 * CSL3: the custom-study scripting language (lexer and parser; the tree walker is CSL3Walker.g).
 *
 * The character stream hands the lexer upper-cased characters (ScriptInterpreter's
 * CaseInsensitiveStringStream), so keywords and names are matched in upper case while token
 * text keeps the user's spelling.
 *
 *   script     := (statement | ';')*
 *   statement  := INPUT name '=' INT|DEC|LOOKUP|TEXT|BOOL '(' "label" (',' expr)* ')'
 *              |  name '=' expr                  a named value (numeric values are plotted
 *              |  expr                           when the script has no PLOT_* call)
 *   expr       := cond ['?' expr ':' expr]
 *   operators  := OR ||  AND &&  == != <>  < <= > >=  + -  * / %  unary -
 *   primary    := number (12, 1.5, 0x1F) | "text" | #RRGGBB | TRUE | FALSE | ( expr )
 *              |  NAME(args)                     a function (SMA, RSI, PLOT_LINE, SUMMARY …)
 *              |  NAME.VALUE                     a lookup value (COLOR.RED, MATYPE.EMA …)
 *              |  NAME | NAME[offset]            a bar field (CLOSE, HIGH …) or a named value;
 *                                                a negative offset looks back (CLOSE[-1])
 *   comments   := // to end of line, or a slash-star block up to star-slash
 *
 * Regenerate (Debian package antlr3): see README.md, "Scripting grammars".
 */
grammar CSL3;

options {
    language = CSharp3;
    output = AST;
    ASTLabelType = CommonTree;
}

tokens {
    PROGRAM;
    ASSIGN;
    EXPRSTMT;
    INPUTDEF;
    CALL;
    IDREF;
    LOOKUPVAL;
    NEG;
    NEGNUM;
    COND;
}

@lexer::namespace { DALLEDEX.T4Chart.Scripting }
@parser::namespace { DALLEDEX.T4Chart.Scripting }
@lexer::modifier { internal }
@parser::modifier { internal }

@lexer::members {
    private IScriptErrorReporter mErrorReporter;

    public void SetErrorReporter(IScriptErrorReporter reporter)
    {
        mErrorReporter = reporter;
    }

    public override void DisplayRecognitionError(string[] tokenNames, RecognitionException e)
    {
        if (mErrorReporter != null)
            mErrorReporter.DisplayRecognitionError(tokenNames, e);
        else
            base.DisplayRecognitionError(tokenNames, e);
    }
}

@parser::members {
    private IScriptErrorReporter mErrorReporter;

    public void SetErrorReporter(IScriptErrorReporter reporter)
    {
        mErrorReporter = reporter;
    }

    public override void DisplayRecognitionError(string[] tokenNames, RecognitionException e)
    {
        if (mErrorReporter != null)
            mErrorReporter.DisplayRecognitionError(tokenNames, e);
        else
            base.DisplayRecognitionError(tokenNames, e);
    }
}

// program_return also tells how many statements the script holds
public program returns [int statementCount]
@after { $statementCount = list_s != null ? list_s.Count : 0; }
    : (s+=statement | SEMI)* EOF -> ^(PROGRAM $s*)
    ;

statement
    : INPUT ID ASSIGNOP INPUTTYPE LPAREN STRING (COMMA expression)* RPAREN
        -> ^(INPUTDEF ID INPUTTYPE STRING expression*)
    | (ID ASSIGNOP) => ID ASSIGNOP expression -> ^(ASSIGN ID expression)
    | expression -> ^(EXPRSTMT expression)
    ;

expression
    : o=orExpr
      ( QUESTION t=expression COLON f=expression -> ^(COND $o $t $f)
      | -> $o
      )
    ;

orExpr
    : andExpr (OR^ andExpr)*
    ;

andExpr
    : equalityExpr (AND^ equalityExpr)*
    ;

equalityExpr
    : relationalExpr ((EQ^ | NOTEQ^) relationalExpr)*
    ;

relationalExpr
    : additiveExpr ((LT^ | LTE^ | GT^ | GTE^) additiveExpr)*
    ;

additiveExpr
    : multiplicativeExpr ((PLUS^ | MINUS^) multiplicativeExpr)*
    ;

multiplicativeExpr
    : unaryExpr ((STAR^ | SLASH^ | PERCENT^) unaryExpr)*
    ;

unaryExpr
    : (MINUS NUMBER) => MINUS NUMBER -> ^(NEGNUM NUMBER)
    | MINUS unaryExpr -> ^(NEG unaryExpr)
    | PLUS! unaryExpr
    | primary
    ;

primary
    : NUMBER
    | STRING
    | COLORLIT
    | TRUE
    | FALSE
    | LPAREN expression RPAREN -> expression
    | (ID LPAREN) => ID LPAREN (expression (COMMA expression)*)? RPAREN -> ^(CALL ID expression*)
    | (ID DOT) => l=ID DOT v=ID -> ^(LOOKUPVAL $l $v)
    | (ID LBRACK) => ID LBRACK expression RBRACK -> ^(IDREF ID expression)
    | ID -> ^(IDREF ID)
    ;

// ---------------------------------------------------------------- lexer (upper-case input)

INPUT     : 'INPUT' ;
INPUTTYPE : 'INT' | 'DEC' | 'LOOKUP' | 'TEXT' | 'BOOL' ;
TRUE      : 'TRUE' ;
FALSE     : 'FALSE' ;
AND       : 'AND' | '&&' ;
OR        : 'OR' | '||' ;

ID        : ('A'..'Z' | '_') ('A'..'Z' | '0'..'9' | '_')* ;

NUMBER
    : '0X' ('0'..'9' | 'A'..'F')+
    | ('0'..'9')+ ('.' ('0'..'9')*)?
    | '.' ('0'..'9')+
    ;

STRING    : '"' (~('"' | '\r' | '\n'))* '"' ;
COLORLIT  : '#' ('0'..'9' | 'A'..'F')+ ;

EQ        : '==' ;
NOTEQ     : '!=' | '<>' ;
LTE       : '<=' ;
GTE       : '>=' ;
LT        : '<' ;
GT        : '>' ;
ASSIGNOP  : '=' ;
PLUS      : '+' ;
MINUS     : '-' ;
STAR      : '*' ;
SLASH     : '/' ;
PERCENT   : '%' ;
QUESTION  : '?' ;
COLON     : ':' ;
COMMA     : ',' ;
DOT       : '.' ;
SEMI      : ';' ;
LPAREN    : '(' ;
RPAREN    : ')' ;
LBRACK    : '[' ;
RBRACK    : ']' ;

LINE_COMMENT  : '//' (~('\r' | '\n'))* { $channel = Hidden; } ;
BLOCK_COMMENT : '/*' (options { greedy = false; } : .)* '*/' { $channel = Hidden; } ;
WS            : (' ' | '\t' | '\r' | '\n' | '\f')+ { $channel = Hidden; } ;
