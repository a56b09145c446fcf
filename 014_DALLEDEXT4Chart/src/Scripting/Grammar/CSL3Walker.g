/*
 * CSL3Walker: walks the tree built by CSL3.g and builds the script's value objects through the
 * ScriptInterpreter callbacks (AddValueRef, AddVarConfig, CreateFunction, GetLocalValueRef,
 * CreateNumericField, GetLookupValue …). Every value gets the token range it came from, so the
 * interpreter can place its errors.
 *
 * Regenerate (Debian package antlr3): see README.md, "Scripting grammars".
 */
tree grammar CSL3Walker;

options {
    language = CSharp3;
    tokenVocab = CSL3;
    ASTLabelType = CommonTree;
}

@namespace { DALLEDEX.T4Chart.Scripting }
@modifier { internal }

@header {
using System;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Scripting.expressions;
}

@members {
    private ScriptInterpreter mInterp;

    public CSL3Walker(ITreeNodeStream input, ScriptInterpreter interp)
        : this(input)
    {
        mInterp = interp;
    }

    private static Range<int> TokenRange(object node)
    {
        CommonTree t = node as CommonTree;
        if (t == null)
            return Range<int>.Empty;
        return new Range<int>(t.TokenStartIndex, t.TokenStopIndex);
    }

    /// <summary>
    /// Gives a new value the token range it came from; the shared empty values keep theirs.
    /// </summary>
    private ValueRef Placed(ValueRef v, object node)
    {
        if (v != null && v != Value.Empty && v != NumValue.Empty && v != ColorValue.Empty)
            v.TokenIndexRange = TokenRange(node);
        return v;
    }

    /// <summary>
    /// A name is a bar field (CLOSE, HIGH …, NIL/NULL for no value) or else a named value of the
    /// script; a field without an index reads the current bar.
    /// </summary>
    private ValueRef NameRef(object node, string id, ValueRef offset)
    {
        string uid = id.ToUpper();
        Type field = FunctionStore.Instance.GetField(uid);
        if (field != null || uid == "NIL" || uid == "NULL")
        {
            if (offset == null)
                offset = new NumValue(0.0);
            if (field == null || typeof(NumValueRef).IsAssignableFrom(field))
                return mInterp.CreateNumericField(uid, offset);
            return mInterp.CreateNonNumericField(uid, offset);
        }
        return mInterp.GetLocalValueRef(TokenRange(node), id, offset);
    }

    private static ValueRef Conditional(ValueRef cond, ValueRef t, ValueRef f)
    {
        if (t is NumValueRef && f is NumValueRef)
            return new NumConditional(cond as BoolValueRef, (NumValueRef)t, (NumValueRef)f);
        if (t is ColorValueRef && f is ColorValueRef)
            return new ColorConditional(cond, (ColorValueRef)t, (ColorValueRef)f);
        return new ValueConditional(cond, t, f);
    }
}

public program
    : ^(PROGRAM statement*)
    | PROGRAM
    ;

statement
@init { List<ValueRef> args = new List<ValueRef>(); }
    : ^(ASSIGN ID e=expr) { mInterp.AddValueRef($ID.text, $e.value); }
    | ^(EXPRSTMT e=expr) { mInterp.AddValueRef(null, $e.value); }
    | ^(INPUTDEF id=ID t=INPUTTYPE s=STRING (a=expr { args.Add($a.value); })*)
        { mInterp.AddVarConfig(TokenRange($start), $id.text, $t.text.ToUpper(), mInterp.DeQuoteText($s.text), args); }
    ;

expr returns [ValueRef value]
@init { List<ValueRef> args = new List<ValueRef>(); }
@after { $value = Placed($value, $start); }
    : ^(COND c=expr t=expr f=expr) { $value = Conditional($c.value, $t.value, $f.value); }
    | ^(OR a=expr b=expr) { $value = new OR($a.value as BoolValueRef, $b.value as BoolValueRef); }
    | ^(AND a=expr b=expr) { $value = new AND($a.value as BoolValueRef, $b.value as BoolValueRef); }
    | ^(EQ a=expr b=expr) { $value = new EQ($a.value, $b.value); }
    | ^(NOTEQ a=expr b=expr) { $value = new NOTEQ($a.value, $b.value); }
    | ^(LT a=expr b=expr) { $value = new LT($a.value, $b.value); }
    | ^(LTE a=expr b=expr) { $value = new LTE($a.value, $b.value); }
    | ^(GT a=expr b=expr) { $value = new GT($a.value, $b.value); }
    | ^(GTE a=expr b=expr) { $value = new GTE($a.value, $b.value); }
    | ^(PLUS a=expr b=expr) { $value = new ADD($a.value, $b.value); }
    | ^(MINUS a=expr b=expr) { $value = new SUBTRACT($a.value, $b.value); }
    | ^(STAR a=expr b=expr) { $value = new MULTIPLY($a.value, $b.value); }
    | ^(SLASH a=expr b=expr) { $value = new DIVIDE($a.value, $b.value); }
    | ^(PERCENT a=expr b=expr)
        { args.Add($a.value); args.Add($b.value); $value = mInterp.CreateFunction(TokenRange($start), "MOD", args); }
    | ^(NEG a=expr) { $value = new SUBTRACT(new NumValue(0.0), $a.value); }
    | ^(NEGNUM nn=NUMBER) { $value = mInterp.GetNumValue($nn.text, true); }
    | nm=NUMBER { $value = mInterp.GetNumValue($nm.text, false); }
    | st=STRING { $value = new Value(mInterp.DeQuoteText($st.text)); }
    | cl=COLORLIT { $value = new ColorValue(mInterp.GetColorValue($cl.text)); }
    | TRUE { $value = new BoolValue(true); }
    | FALSE { $value = new BoolValue(false); }
    | ^(CALL id=ID (a=expr { args.Add($a.value); })*)
        { $value = mInterp.CreateFunction(TokenRange($start), $id.text, args); }
    | ^(LOOKUPVAL l=ID v=ID) { $value = mInterp.GetLookupValue(TokenRange($start), $l.text, $v.text); }
    | ^(IDREF id=ID (o=expr)?) { $value = NameRef($start, $id.text, $o.value); }
    ;
