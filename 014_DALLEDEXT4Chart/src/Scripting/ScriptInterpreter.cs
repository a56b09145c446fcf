/*
 * Compiles a chart script into value objects that evaluate against one bar series. The constructor
 * lexes the text case-insensitively, parses it with ANTLR and walks the tree; the walker calls
 * back into this class to create functions, fields, lookups, locals and input configurations.
 * Those callbacks fill shared collections: functions, plot configs, summaries, locals and cached
 * computations. Errors are recorded as character spans derived from token indexes. After the walk,
 * PostProcessScript adds default plots and a summary and flags identifiers that were referenced
 * but never assigned. Callers read the results through the list properties and drive the cached
 * computations with Reset and Update.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Antlr.Runtime;
using Antlr.Runtime.Tree;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Scripting.expressions;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.Scripting.commands;

namespace DALLEDEX.T4Chart.Scripting
{
    internal class ScriptInterpreter
    {
        /// <summary>
        /// Series handed to every ScriptContext, field and computation built here; it is left unset
        /// when the script is empty.
        /// </summary>
        private BarDataSeries mBarSeries;
        /// <summary>
        /// Configuration store shared across compilations: each Add*VarConfig method reads the
        /// stored value for an input, validates it and writes the rebuilt config back.
        /// </summary>
        private ConfigurationState mLocalConfigState;
        private ComponentTrace mTrace = new ComponentTrace(ComponentTrace.TraceLevel.Error);

        private string mScript;
        /// <summary>
        /// Token table filled once in the constructor; every token index used in error reporting
        /// and span lookups is an index into this array.
        /// </summary>
        private IToken[] mTokens;

        private List<ScriptError> mScriptErrors = new List<ScriptError>();

        /// <summary>
        /// Numeric values assigned to identifiers, in assignment order; assigning an ID again
        /// removes its earlier entry and appends the new one.
        /// </summary>
        private List<Function> mFunctions = new List<Function>();
        /// <summary>
        /// Plot configurations from explicit plot statements, or the defaults built in
        /// PostProcessScript when there are none.
        /// </summary>
        private List<PlotConfig> mPlotFunctions = new List<PlotConfig>();
        private List<ISummaryFunction> mSummaries = new List<ISummaryFunction>();

        /// <summary>
        /// Union of the properties of every field created through CreateNumericField or
        /// CreateNonNumericField.
        /// </summary>
        private SCriptProperties mScriptProperties = SCriptProperties.Empty;

        /// <summary>
        /// Upper-case identifier to value: holds assigned values, anonymous values and input
        /// configurations alike, so all three share one namespace.
        /// </summary>
        private Dictionary<string, ValueRef> mLocals = new Dictionary<string, ValueRef>();
        /// <summary>
        /// Cached computations, keyed by a string built from their arguments so equal calls share
        /// one instance; Reset and Update iterate exactly these.
        /// </summary>
        private Dictionary<string, COMP> mLocalComps = new Dictionary<string, COMP>();
        /// <summary>
        /// References to identifiers not yet assigned at the point they were read; they are checked
        /// only after the whole walk.
        /// </summary>
        private List<LocalVarRef> mDeferredLocalRefs = new List<LocalVarRef>();

        /// <summary>
        /// Input IDs in declaration order; an input declared twice appears twice.
        /// </summary>
        private List<string> mLocalConfigVarIDs = new List<string>();

        /// <summary>
        /// Settings recorded by SCRIPT, VSCALE_RANGE and VSCALE_DECIMALS under fixed keys and read
        /// back through GetStudyConfig.
        /// </summary>
        private Dictionary<string, object> mStudyConfigValues = new Dictionary<string, object>();

        /// <summary>
        /// Remembers a forward reference's identifier and token span, so an error can be placed on
        /// it once the walk shows it was never defined.
        /// </summary>
        private class LocalVarRef
        {
            public readonly string ID;
            public readonly Range<int> TokenIndexRange;

            public LocalVarRef(string id, Range<int> tokenIndexRange)
            {
                ID = id;
                TokenIndexRange = tokenIndexRange;
            }
        }

        public ScriptInterpreter(BarDataSeries series, string script) : this(series, script, new ConfigurationState())
        {
        }

        /// <summary>
        /// An empty or null script returns before anything else is set up, so the result lists stay
        /// empty and no default summary is added.
        /// </summary>
        public ScriptInterpreter(BarDataSeries series, string script, ConfigurationState state)
        {
            mScript = script;

            if (string.IsNullOrEmpty(mScript))
            {
                return;
            }

            FunctionStore f = FunctionStore.Instance;
            
            mLocalConfigState = state;
            mBarSeries = series;

            // A single reporter is shared by the lexer and the parser, so both route their errors
            // into this interpreter.
            ScriptErrorReporter r = new ScriptErrorReporter(this);

            // The wrapping stream hands upper-cased characters to the lexer's lookahead, so
            // keywords and identifiers match in any case.
            ICharStream css = new CaseInsensitiveStringStream(script);

           
            CSL3Lexer lex = new CSL3Lexer(css);
            lex.SetErrorReporter(r);

            CommonTokenStream ts = new CommonTokenStream(lex);

            // The stream reads the lexer lazily; the whole script is read here so the token
            // table below holds every token.
            ts.Fill();
            // The tokens are copied into an array so that GetToken can look them up by index in
            // constant time.
            IList tokens = ts.GetTokens();
            mTokens = new IToken[tokens.Count];

            for (int i = 0; i < tokens.Count; i++)
            {
                mTokens[i] = tokens[i] as IToken;
            }

            //  Create Parser
            CSL3Parser parser = new CSL3Parser(ts);
            parser.SetErrorReporter(r);

            // Syntax errors go to the reporter while parsing; a tree is still returned and walked.
            CSL3Parser.program_return pp = parser.program();

            // Did we get our abstract syntax tree?
            CommonTree t = pp.Tree;
            mTrace.InfoTrace(t.ToStringTree());

            //	Walk AST: NOTE: Here is where we build the object heirarchy from the AST
            CommonTreeNodeStream nodes = new CommonTreeNodeStream((object)t);
            // Giving the node stream the same token stream keeps the walker's token indexes
            // aligned with mTokens.
            nodes.TokenStream = ts;

            // The walker receives this instance and calls CreateFunction, AddValueRef,
            // GetLocalValueRef and the other callbacks in script order. That order is what makes a
            // reference either a direct local or a deferred forward reference.
            CSL3Walker walker = new CSL3Walker(nodes, this);
            walker.program();

            // Must run after the walk, since every step inspects what the callbacks collected.
            PostProcessScript();
        }

        /// <summary>
        /// Applies defaults once the walk is done. With no explicit plot, each anonymous function
        /// (ID starting with "~") gets a line plot. The loop runs from last to first, so functions
        /// ~V1, X, ~V2 produce plots for ~V2 and then ~V1, and X is not plotted.
        /// </summary>
        void PostProcessScript()
        {
            if (mPlotFunctions.Count == 0)
            {
                for (int i = mFunctions.Count - 1; i >= 0; i--)
                {
                    Function f = mFunctions[i];

                    if (f.ID.StartsWith("~"))
                    {
                        PlotConfig cfg = new PlotConfig(ChartPlotType.Line);
                        cfg.Fields = new string[] { f.ID };

                        mPlotFunctions.Add(cfg);
                    }
                }
            }

            // Without a summary statement, a summary is added from the SCRIPT label if one was
            // set, otherwise from the fixed text "CUS".
            if (mSummaries.Count == 0)
            {
                object label = null;
                
                if (mStudyConfigValues.TryGetValue("SCRIPT_LABEL", out label) && label is string)
                {
                    mSummaries.Add(new SUMMARY(new ScriptContext(this, mBarSeries, Range<int>.Empty), new ValueRef[] {new Value(label)}));
                }
                else
                {
                    mSummaries.Add(new SUMMARY(new ScriptContext(this, mBarSeries, Range<int>.Empty), new ValueRef[] { new Value("CUS")}));
                }
            }

            // A reference made before its assignment is accepted if the identifier is assigned
            // anywhere later. Only IDs still absent from the locals after the whole walk are
            // reported. Both sides are upper-case, so case differences never cause a false error.
            foreach(LocalVarRef vref in mDeferredLocalRefs)
            {                
                if(!mLocals.ContainsKey(vref.ID))
                {
                    RegisterError(vref.TokenIndexRange, "Undefined value identifier.");                  
                }
            }
        } 
       
        /// <summary>
        /// Returns the live dictionary itself, so callers see later assignments and share it with
        /// this interpreter.
        /// </summary>
        internal Dictionary<string, ValueRef> Locals
        {
            get { return mLocals; }
        }
        
        /// <summary>
        /// Upper-cases the ID to match the stored keys and returns Value.Empty when it is absent.
        /// </summary>
        public ValueRef GetLocalValueRef(string id)
        {
            ValueRef v = Value.Empty;

            if (mLocals.TryGetValue(id.ToUpper(), out v))
            {
                return v;
            }

            return Value.Empty;
        }

        /// <summary>
        /// An index outside the token table yields null instead of throwing; the span helpers rely
        /// on this to return an empty range.
        /// </summary>
        public IToken GetToken(int index)
        {
            if (index < 0 || index >= mTokens.Length)
            {
                return null;
            }

            return mTokens[index];
        }

        public string GetTokenText(int tokenIndex)
        {
            IToken t = GetToken(tokenIndex);
            return t.Text;
        }

        /// <summary>
        /// Returns the original script text from the start of the first token to the end of the
        /// last one.
        /// </summary>
        public string GetTokenText(Range<int> tokenIndexRange)
        {
            Range<int> r = GetCharacterRangeFromTokenIndexRange(tokenIndexRange);
            return mScript.Substring(r.Start, r.End - r.Start);
        }

        public Range<int> GetCharacterRange(int startLine, int startChar, int endLine, int endChar)
        {
            startLine -= 1;
            endLine -= 1;

            string[] lines = mScript.Split(new string[] {"\r\n"}, StringSplitOptions.None);

            int startIndex = startChar;
            int endIndex = endChar;

            for (int i = 0; i < lines.Length; i++)
            {
                if (i < startLine)
                {
                    startIndex += (lines[i].Length + 2);
                }

                if (i < endLine)
                {
                    endIndex += (lines[i].Length + 2);
                }
            }

            return new Range<int>(startIndex, endIndex );
        }

        /// <summary>
        /// The end offset is the last token's column plus its text length, so the range covers that
        /// whole token. If either index falls outside the token table, Range&lt;int&gt;.Empty is
        /// returned.
        /// </summary>
        public Range<int> GetCharacterRangeFromTokenIndexRange(Range<int> tokenIndexRange)
        {
            IToken start = GetToken(tokenIndexRange.Start);
            IToken end = GetToken(tokenIndexRange.End);

            if (start != null && end != null)
            {
                Range<int> cr = GetCharacterRange(start.Line, start.CharPositionInLine, end.Line, end.CharPositionInLine + end.Text.Length);                
                return cr; 
            }

            return Range<int>.Empty;
        }

        /// <summary>
        /// Errors are stored as a start offset and a length; a span covering characters 10 to 15
        /// becomes ScriptError(10, 5).
        /// </summary>
        public void RegisterError(ValueRef vref, string errMsg)
        {
            Range<int> pos = GetCharacterRangeFromTokenIndexRange(vref.TokenIndexRange);
            ScriptError e = new ScriptError(pos.Start, pos.End - pos.Start, errMsg);
            mScriptErrors.Add(e);
        }

        /// <summary>
        /// A single token is treated as a range that starts and ends on that token.
        /// </summary>
        public void RegisterError(int tokenIndex, string errMsg)
        {
            RegisterError(new Range<int>(tokenIndex, tokenIndex), errMsg);
        }

        public void RegisterError(Range<int> tokenIndexRange, string errMsg)
        {
            Range<int> pos = GetCharacterRangeFromTokenIndexRange(tokenIndexRange);
            ScriptError e = new ScriptError(pos.Start, pos.End - pos.Start, errMsg);
            mScriptErrors.Add(e);
        }

        public void RegisterError(string[] tokens, RecognitionException e)
        {
        }

        public void RegisterError(ScriptError e)
        {
            mScriptErrors.Add(e);
        }

        /// <summary>
        /// Each failed argument gets its own error, placed on that argument's span. The index is
        /// 0-based in the result and shown 1-based, so ArgumentIndex 1 reads "Argument 2 expected
        /// ...".
        /// </summary>
        public void RegisterArgumentErrors(ArgumentValidationResult res, List<ValueRef> arguments)
        {
            foreach (ArgumentValidationError v in res.Errors)
            {
                string msg = string.Format("Argument {0} expected a {1} value, not a {2} value.", v.ArgumentIndex + 1, v.ExpectedType, v.ProvidedType);
                RegisterError(arguments[v.ArgumentIndex].TokenIndexRange, msg);
            }
        }
        
        /// <summary>
        /// AsReadOnly wraps the live list, so errors registered later still show through the
        /// returned view.
        /// </summary>
        public IList<ScriptError> ScriptErrors
        {
            get { return mScriptErrors.AsReadOnly(); }
        }

        /// <summary>
        /// Reaches only the computations created by GetRSI, GetSAR, GetTrueRange, GetBuyPr,
        /// GetSellPr and GetULT; functions built by FunctionStore are not in mLocalComps.
        /// </summary>
        public void Reset()
        {
            foreach(COMP c in mLocalComps.Values)
            {
                c.ReCompute();
            }
        }

        /// <summary>
        /// Applies the same reach as Reset, calling Update on each cached computation.
        /// </summary>
        public void Update()
        {
            foreach(COMP c in mLocalComps.Values)
            {
                c.Update();
            }
        }

        public IList<Function> Functions
        {
            get { return mFunctions.AsReadOnly(); }
        }

        public IList<PlotConfig> PlotFunctions
        {
            get { return mPlotFunctions.AsReadOnly(); }
        }

        public IList<ISummaryFunction> Summaries
        {
            get { return mSummaries.AsReadOnly(); }
        }

        public SCriptProperties ScriptProperties
        {
            get { return mScriptProperties; }
        }

        /// <summary>
        /// Returns null for an unset key. The keys written here are SCRIPT_LABEL, SCRIPT_NAME,
        /// SCRIPT_DESCRIPTION, VSCALE_RANGE_START, VSCALE_RANGE_END and VSCALE_DECIMALS, and the
        /// lookup is case-sensitive.
        /// </summary>
        public object GetStudyConfig(string id)
        {
            object val = null;
            if(mStudyConfigValues.TryGetValue(id, out val))
            {
                return val;
            }

            return null;
        } 
        
        /// <summary>
        /// Wraps a single argument in a list and delegates to the list overload.
        /// </summary>
        public ValueRef CreateFunction(Range<int> tokenIndexRange, string id, ValueRef value)
        {
            List<ValueRef> args = new List<ValueRef>();
            args.Add(value);

            return CreateFunction(tokenIndexRange, id, args);
        }

        /// <summary>
        /// Upper-cases the ID and resolves it in three ways. Moving-average aliases are rewritten
        /// to MOV with an MAType appended to the caller's list, so EMA(CLOSE,10) reaches the store
        /// as MOV(CLOSE,10,EMA). TR, BUYPR, SELLPR, RSI, SAR and ULT come from cached computations.
        /// SCRIPT and the VSCALE statements record settings and yield Value.Empty. An unknown ID is
        /// only traced and returns NumValue.Empty, with no script error.
        /// </summary>
        public ValueRef CreateFunction(Range<int> tokenIndexRange, string id, List<ValueRef> parameters)
        {
            id = id.ToUpper();

            // The context carries the call's token span into whatever FunctionStore builds, so
            // errors inside that function land on this call.
            ScriptContext c = new ScriptContext(this, mBarSeries, tokenIndexRange);

            switch (id)
            {
                // Each alias case breaks out of the switch instead of returning, so the rewritten
                // MOV call still goes through FunctionStore below.
                case "SMA":
                    {
                        id = "MOV";
                        parameters.Add(new Value(MAType.SMA));
                    }

                    break;

                case "EMA":
                    {
                        id = "MOV";
                        parameters.Add(new Value(MAType.EMA));
                    }

                    break;

                case "SMMA":
                    {
                        id = "MOV";
                        parameters.Add(new Value(MAType.SMMA));
                    }

                    break;

                case "HMA":
                    {
                        id = "MOV";
                        parameters.Add(new Value(MAType.HMA));
                    }
                    break;

                case "WILDERMA":
                    {
                        id = "MOV";
                        parameters.Add(new Value(MAType.WilderMA));
                    }
                    break;

                case "LWMA":
                    {
                        id = "MOV";
                        parameters.Add(new Value(MAType.LWMA));
                    }
                    break;

                case "LSMA":
                    {
                        id = "MOV";
                        parameters.Add(new Value(MAType.LSMA));
                    }
                    break;

                case "TR":
                    {
                        return GetTrueRange();
                    }

                case "BUYPR":
                    {
                        return GetBuyPr();
                    }

                case "SELLPR":
                    {
                        return GetSellPr();
                    }

                // Only the first parameter is used as the period count; extra ones are ignored,
                // and a missing one is traced but not reported to the script.
                case "RSI":
                    {
                        if (parameters.Count > 0)
                        {
                            return GetRSI(parameters[0]);
                        }
                        else
                        {
                            Tracing.ErrorTrace("ScriptInterpreter.CreateFunction(), Not enough parameters to create function '{0}'", id);
                            return NumValue.Empty;
                        }
                    }

                // Takes the first two parameters; GetSAR keys its cache on both values.
                case "SAR":
                    {
                        if (parameters.Count > 1)
                        {
                            return GetSAR(parameters[0], parameters[1]);
                        }
                        else
                        {
                            Tracing.ErrorTrace("ScriptInterpreter.CreateFunction(), Not enough parameters to create function '{0}'", id);
                            return NumValue.Empty;
                        }
                    }

                // Needs three period parameters; GetULT returns NumValue.Empty if any has no
                // integer value.
                case "ULT":
                    {
                        if (parameters.Count > 2)
                        {
                            return GetULT(parameters[0], parameters[1], parameters[2]);
                        }
                        else
                        {
                            Tracing.ErrorTrace("ScriptInterpreter.CreateFunction(), Not enough parameters to create function '{0}'", id);
                            return NumValue.Empty;
                        }
                    }

                // These are statements: they change interpreter settings and give the caller an
                // empty value rather than a series.
                case "SCRIPT":
                    {
                        SCRIPT(parameters);
                        return Value.Empty;
                    }
      
                case "VSCALE_RANGE":
                    {
                        VSCALE_RANGE(tokenIndexRange, parameters);
                        return Value.Empty;
                    }

                case "VSCALE_DECIMALS":
                    {
                        VSCALE_DECIMALS(parameters);
                        return Value.Empty;
                    }
            }
            

            // The store builds the function from its ID and the possibly extended parameter list;
            // null means it does not know the ID.
            ValueRef fref = FunctionStore.Instance.CreateFunction(id, parameters, c);

            if(fref == null)
            {
                Tracing.ErrorTrace("ScriptInterpreter.CreateFunction(), Unrecognized function: '{0}'", id);
                return NumValue.Empty;
            }

            mTrace.InfoTrace("ScriptInterpreter.CreateFunction(), Created function, id: {0}, np: {1}", id, parameters.Count);
            return fref;
        }

        /// <summary>
        /// Accepts one to three string arguments: a required label, an optional name and an
        /// optional description. Each check tests the parameters against one, two or three string
        /// types. An empty label or name stops processing, while an empty description is only
        /// traced. All failures are traced only, never registered as script errors.
        /// </summary>
        void SCRIPT(List<ValueRef> parameters)
        {
            if (parameters.Count <= 0 || parameters.Count > 3)
            {
                Tracing.ErrorTrace("ScriptInterpreter.SCRIPT(), Expected 2 arguments. Got {0}", parameters.Count);
                return;
            }

            bool isLabeled = FunctionStore.ValidateArgs(new Type[] { typeof(string) }, parameters.ToArray());
            bool isNamed = FunctionStore.ValidateArgs(new Type[] { typeof(string), typeof(string) }, parameters.ToArray());
            bool isDescribed = FunctionStore.ValidateArgs(new Type[] { typeof(string), typeof(string), typeof(string) }, parameters.ToArray());

            if (!isLabeled)
            {
                Tracing.ErrorTrace("ScriptInterpreter.SCRIPT(), Invalid arguments.");
                return;
            }

            // process label
            if (isLabeled)
            {
                string label = parameters[0].GetStringValue(0);

                if (string.IsNullOrEmpty(label))
                {
                    Tracing.ErrorTrace("ScriptInterpreter.SCRIPT(), Invalid script label.");
                    return;
                }

                // PostProcessScript reads this key to label the default summary.
                mStudyConfigValues["SCRIPT_LABEL"] = label;
            }
            else
            {
                Tracing.ErrorTrace("ScriptInterpreter.SCRIPT(), Invalid arguments.");
                return;
            }

            //  process name
            if(isNamed)
            {
                string name = parameters[1].GetStringValue(0);

                if (string.IsNullOrEmpty(name))
                {
                    Tracing.ErrorTrace("ScriptInterpreter.SCRIPT(), Invalid script name.");
                    return;
                }

                // Stored only when the two-string check passes.
                mStudyConfigValues["SCRIPT_NAME"] = name;
            }

            if (isDescribed)
            {
                string desc = parameters[2].GetStringValue(0);

                if (string.IsNullOrEmpty(desc))
                {
                    Tracing.ErrorTrace("ScriptInterpreter.SCRIPT(), Invalid script description.");                    
                }
                else mStudyConfigValues["SCRIPT_DESCRIPTION"] = desc;              
            }
        }

        /// <summary>
        /// Requires exactly two numeric arguments. A wrong count is reported on the whole
        /// statement, while type failures are reported on each offending argument.
        /// </summary>
        void VSCALE_RANGE(Range<int> tokenIndexRange, List<ValueRef> parameters)
        {
            if (parameters.Count != 2)
            {
                RegisterError(tokenIndexRange,"Invalid arguments to method VSCALE_RANGE. Expected 2 numeric arguments.");         
                return;
            }

            ArgumentValidationResult vres = FunctionStore.ValidateArgs2(new Type[] { typeof(NumValueRef), typeof(NumValueRef) }, parameters.ToArray());

            if (!vres.ArgsValid)
            {
                RegisterArgumentErrors(vres, parameters);
                return;
            }

            // Only the value at index 0 is taken, so an argument is read as a constant.
            double? start = parameters[0].GetDoubleValue(0);
            double? end = parameters[1].GetDoubleValue(0);

            if (!start.HasValue || !end.HasValue)
            {
                RegisterError(tokenIndexRange, "Either start or end values are invalid.");
                return;
            }
                       
            mStudyConfigValues["VSCALE_RANGE_START"] = start.Value;
            mStudyConfigValues["VSCALE_RANGE_END"] = end.Value;
        }

        /// <summary>
        /// The value is truncated by the int cast, so 2.9 becomes 2. Failures are traced, not
        /// registered as script errors.
        /// </summary>
        void VSCALE_DECIMALS(List<ValueRef> parameters)
        {
            if (parameters.Count != 1)
            {
                Tracing.ErrorTrace("ScriptInterpreter.VSCALE_DECIMALS(), Expected 1 arguments. Got {0}", parameters.Count);
                return;
            }

            bool isValid = FunctionStore.ValidateArgs(new Type[] { typeof(NumValueRef) }, parameters.ToArray());

            if (!isValid)
            {
                Tracing.ErrorTrace("ScriptInterpreter.VSCALE_DECIMALS(), Invalid arguments.");
                return;
            }

            double? val = parameters[0].GetDoubleValue(0);

            if (!val.HasValue)
            {
                Tracing.ErrorTrace("ScriptInterpreter.VSCALE_DECIMALS(), Invalid arguments.");
            }
            else mStudyConfigValues["VSCALE_DECIMALS"] = (int)val.Value;
        }

        /// <summary>
        /// Dispatches on the exact input type keyword. INT pads the arguments to default, min and
        /// max; DEC pads to default, min, max and increment. Padding changes the caller's list and
        /// makes the indexed reads below possible. Whether an absent argument is acceptable is then
        /// decided by the target method's checks. LOOKUP chooses color or enum by the runtime type
        /// of the first argument.
        /// </summary>
        public void AddVarConfig(Range<int> tokenIndexRange, string id, string configtype, string label, List<ValueRef> args)
        {
            mTrace.InfoTrace("ScriptInterpreter.AddVarConfig(), id: {0}, configtype: {1}, label: {2}, args: {3}", id, configtype, label, args.Count);

            switch (configtype)
            {
                case "INT":
                    {                      
                        while (args.Count < 3)
                        {
                            args.Add(Value.Empty);
                        }

                        // An argument that is not a NumValueRef becomes null through the as-casts,
                        // and AddIntVarConfig then skips the input.
                        AddIntVarConfig(tokenIndexRange, id, label, args[0] as NumValueRef, args[1] as NumValueRef, args[2] as NumValueRef);
                    }

                    break;

                case "DEC":
                    {
                        while (args.Count < 4)
                        {
                            args.Add(Value.Empty);
                        }

                        AddDecimalVarConfig(tokenIndexRange, id, label, args[0] as NumValueRef, args[1] as NumValueRef, args[2] as NumValueRef, args[3] as NumValueRef);
                    }

                    break;

                case "LOOKUP":
                    {
                        // A color default goes to the color input and an enum default to the enum
                        // input; any other default is an invalid INPUT.
                        bool isColor = args.Count > 0 && (args[0].Type == typeof(Color));

                        if(isColor)
                        {
                            AddColorVarConfig(id, label, args[0] as ColorValueRef);
                        }                       
                        else if(args.Count > 0 && args[0].Type.IsEnum)
                        {
                            AddEnumVarConfig(id, label, args[0]);
                        }
                        else
                        {
                            RegisterError(tokenIndexRange, "Invalid INPUT type.");
                        } 
                    }
                    break;

                case "TEXT":
                    {
                        AddOtherVarConfig(id, label, args[0]);
                    }
                    break;

                case "BOOL":
                    {
                        AddOtherVarConfig(id, label, args[0]);
                    }
                    break;

                default:
                    Tracing.ErrorTrace("ScriptInterpreter.AddVarConfig(), Unrecognized configuration type: '{0}'", configtype);
                    break;
            }
        }

        /// <summary>
        /// Returns silently if the ID, label or any of the three numbers is missing. The numbers
        /// are truncated to int. A stored int value is reused only when it lies within min and max;
        /// with default 14, range 2 to 100 and stored 200, the value becomes 14. The rebuilt config
        /// replaces the local and is saved back, so the next compilation starts from it.
        /// </summary>
        public void AddIntVarConfig(Range<int> tokenIndexRange, string id, string label, NumValueRef defvalref, NumValueRef minvalref, NumValueRef maxvalref)
        {
            if( string.IsNullOrEmpty(id) ||
                string.IsNullOrEmpty(label) ||
                defvalref == null || !defvalref.GetNumValue(0).HasValue ||
                minvalref == null || !minvalref.GetNumValue(0).HasValue ||
                maxvalref == null || !maxvalref.GetNumValue(0).HasValue )
            {
                return;
            }

            id = id.ToUpper();

            int defval = (int)defvalref.GetNumValue(0).Value;
            int minval = (int)minvalref.GetNumValue(0).Value;
            int maxval = (int)maxvalref.GetNumValue(0).Value;

            NumConfigValueRef config = mLocalConfigState.GetConfigValue(id) as NumConfigValueRef;

            int val = defval;

            if (config != null)
            {
                if (config.Type == typeof(int))
                {
                    // ChangeType turns the boxed stored value into an int before the range check.
                    val = (int)Convert.ChangeType(config.GetValue(0), typeof(int));
                    
                    if (val < minval || val > maxval)
                    {
                        val = defval;
                    }
                }
            }

            PropertyConfigAttribute attr = new PropertyConfigAttribute(id, "");
            attr.DisplayName = label;
            attr.MinValue = (double)minval;
            attr.MaxValue = (double)maxval;

            config = new NumConfigValueRef(attr, val);
            // Storing the input as a local lets later references to its ID resolve to it, and
            // keeps PostProcessScript from flagging them.
            mLocals[id] = config;

            mLocalConfigVarIDs.Add(id);
            mLocalConfigState.SaveConfigValue(id, config);
        }

        /// <summary>
        /// Works like AddIntVarConfig but with doubles, adding a display precision and a step. The
        /// precision is the digit count after '.' in the token where the default starts. Default
        /// text "0.25" gives 2 decimals and, with no increment, a step of 5 × 10^-2 = 0.05. Default
        /// "3" has no '.', so the precision stays 1 and the step 0.5.
        /// </summary>
        public void AddDecimalVarConfig(Range<int> tokenIndexRange, string id, string label, NumValueRef defvalref, NumValueRef minvalref, NumValueRef maxvalref, NumValueRef incrref)
        {
            if (string.IsNullOrEmpty(id) ||
               string.IsNullOrEmpty(label) ||
               defvalref == null || !defvalref.GetNumValue(0).HasValue ||
               minvalref == null || !minvalref.GetNumValue(0).HasValue ||
               maxvalref == null || !maxvalref.GetNumValue(0).HasValue)
            {
                return;
            }

            id = id.ToUpper();

            double defval = defvalref.GetNumValue(0).Value;
            double minval = minvalref.GetNumValue(0).Value;
            double maxval = maxvalref.GetNumValue(0).Value;

            int decimals = 1;
            double incremental = 0.5;

            IToken defToken = GetToken(defvalref.TokenIndexRange.Start);

            if (defToken != null)
            {
                string defValText = defToken.Text;

                string[] parts = defValText.Split('.');

                if (parts.Length == 2)
                {
                    decimals = parts[1].Length;
                }
            }

            // An explicit increment argument wins over the step derived from the decimals.
            if (incrref != null && incrref.GetNumValue(0).HasValue)
            {
                incremental = (double)incrref.GetNumValue(0).Value;
            }
            else 
            {
                incremental = 5.0 * Math.Pow(10.0, -1 * decimals);
            }           

            NumConfigValueRef config = mLocalConfigState.GetConfigValue(id) as NumConfigValueRef;

            double val = defval;

            if (config != null)
            {
                // A stored value is accepted from any floating or decimal type. The negated range
                // test also rejects NaN, because every comparison with NaN is false.
                if (config.Type == typeof(double) || config.Type == typeof(float) || config.Type == typeof(decimal))
                {
                    val = (double)Convert.ChangeType(config.GetValue(0), typeof(double));

                    if (!(val >= minval && val <= maxval))
                    {
                        val = defval;
                    }
                }
            }

            PropertyConfigAttribute attr = new PropertyConfigAttribute(id, "");
            attr.DisplayName = label;
            attr.MinValue = (double)minval;
            attr.MaxValue = (double)maxval;
            attr.DisplayDecimals = decimals;
            attr.ValueIncrement = incremental;

            config = new NumConfigValueRef(attr, val);
            mLocals[id] = config;

            mLocalConfigVarIDs.Add(id);
            mLocalConfigState.SaveConfigValue(id, config);
        }

        /// <summary>
        /// A stored Color replaces the default without any range check; a missing or colorless
        /// default skips the input.
        /// </summary>
        public void AddColorVarConfig(string id, string label, ColorValueRef defvalref)
        {
            if (string.IsNullOrEmpty(id) ||
               string.IsNullOrEmpty(label) ||
                defvalref == null || !defvalref.GetColorValue(0).HasValue)
            {
                return;
            }

            id = id.ToUpper();

            Color defval = defvalref.GetColorValue(0).Value;

            ColorConfigValueRef config = mLocalConfigState.GetConfigValue(id) as ColorConfigValueRef;

            Color val = defval;

            if (config != null)
            {
                if (config.Type == typeof(Color))
                {
                    // ChangeType only unboxes here, since the config's type was already checked to
                    // be Color.
                    val = (Color)Convert.ChangeType(config.GetValue(0), typeof(Color));                  
                }
            }

            PropertyConfigAttribute attr = new PropertyConfigAttribute(id, "");
            attr.DisplayName = label;
           
            config = new ColorConfigValueRef(attr, val);
            mLocals[id] = config;

            mLocalConfigVarIDs.Add(id);
            mLocalConfigState.SaveConfigValue(id, config);
        }

        /// <summary>
        /// Any enum-typed stored value replaces the default; otherwise the default's value is used.
        /// </summary>
        public void AddEnumVarConfig(string id, string label, ValueRef defvalref)
        {
            if (string.IsNullOrEmpty(id) ||
               string.IsNullOrEmpty(label) ||
                defvalref == null)
            {
                return;
            }

            id = id.ToUpper();

            object defval = defvalref.GetValue(0);

            ConfigValueRef config = mLocalConfigState.GetConfigValue(id) as ConfigValueRef;

            object val = defval;

            if (config != null)
            {
                if (config.Type.IsEnum)
                {
                    val = config.GetValue(0);
                }
            }

            PropertyConfigAttribute attr = new PropertyConfigAttribute(id, "");
            attr.DisplayName = label;

            config = new ConfigValueRef(attr, val);
            mLocals[id] = config;

            mLocalConfigVarIDs.Add(id);
            mLocalConfigState.SaveConfigValue(id, config);
        }

        /// <summary>
        /// Used for TEXT and BOOL inputs. A stored value is reused only if its type equals the
        /// default's runtime type, so a string default keeps a stored string but ignores a stored
        /// bool.
        /// </summary>
        public void AddOtherVarConfig(string id, string label, ValueRef defvalref)
        {
            if (string.IsNullOrEmpty(id) ||
               string.IsNullOrEmpty(label) ||
                defvalref == null)
            {
                return;
            }

            id = id.ToUpper();

            object defval = defvalref.GetValue(0);

            ConfigValueRef config = mLocalConfigState.GetConfigValue(id) as ConfigValueRef;

            object val = defval;

            if (config != null)
            {
                if (config.Type == defval.GetType())
                {
                    val = config.GetValue(0);
                }
            }

            PropertyConfigAttribute attr = new PropertyConfigAttribute(id, "");
            attr.DisplayName = label;

            config = new ConfigValueRef(attr, val);
            mLocals[id] = config;

            mLocalConfigVarIDs.Add(id);
            mLocalConfigState.SaveConfigValue(id, config);
        }

        /// <summary>
        /// Returns a copy in declaration order; changing it does not affect the interpreter.
        /// </summary>
        public string[] GetConfigurableParameters()
        {
            return mLocalConfigVarIDs.ToArray();
        }

        /// <summary>
        /// Handles an assignment. Empty values are dropped, and plot statements go to
        /// AddPlotFunction. An unnamed value gets the next anonymous ID. A named value is first
        /// checked for a circular reference and then stored: numeric values become Functions,
        /// summaries are appended, and every kind lands in the locals.
        /// </summary>
        public void AddValueRef(string id, ValueRef vref)
        {
            if(vref == Value.Empty)
            {
                return;
            }

            if(vref is IPlotFunction)
            {
                AddPlotFunction(vref);
                return;
            }

            PlotConfig cfg = PlotConfig.Empty;

            if (string.IsNullOrEmpty(id))
            {
                id = GetAnonID();
            }
            else
            {
                try
                {
                    // Walks the value's expression tree depth-first with an explicit stack.
                    // Reaching a reference to the ID being assigned is a cycle. The exception is
                    // thrown on the first hit, so the catch below registers exactly one error, on
                    // the assignment's span.
                    Stack<ValueRef> vs = new Stack<ValueRef>();
                    vs.Push(vref);

                    Dictionary<string, string> visited = new Dictionary<string, string>();

                    while (vs.Count > 0)
                    {
                        ValueRef v = vs.Pop();

                        string sid = "";

                        if (v is LOCALVAL)
                        {
                            LOCALVAL l = v as LOCALVAL;

                            if (l.ID == id.ToUpper())
                            {
                                string msg = string.Format("Circular referrence: {0} ->", id);
                                throw new CircularReferrenceException(msg);
                            }

                            sid = l.ID;
                        }
                        else if (v is LOCALVALNUM)
                        {
                            LOCALVALNUM l = v as LOCALVALNUM;

                            if (l.ID == id.ToUpper())
                            {
                                string msg = string.Format("Circular referrence: {0} ->", id);
                                throw new CircularReferrenceException(msg);
                            }

                            sid = l.ID;
                        }
                        else if (v is LOCALVALCOLOR)
                        {
                            LOCALVALCOLOR l = v as LOCALVALCOLOR;

                            if (l.ID == id.ToUpper())
                            {
                                string msg = string.Format("Circular referrence: {0} ->", id);
                                throw new CircularReferrenceException(msg);
                            }

                            sid = l.ID;
                        }
                        else if (v is REF)
                        {
                            REF _ref = v as REF;

                            if (_ref.ID == id.ToUpper())
                            {
                                // A same-ID reference counts as a cycle only when its offset is
                                // NumValue.Empty or a constant NumValue with integer value zero or
                                // more. A constant negative offset, or a computed one, passes. A
                                // forward "X = X + 1" gets offset 0 from GetLocalValueRef and is
                                // rejected. The object casts make the Empty test a reference
                                // comparison.
                                if ((object)_ref.Offset == (object)NumValue.Empty || (_ref.Offset is NumValue && ((NumValue)_ref.Offset).GetIntValue(0) >= 0))
                                {
                                    string msg = string.Format("Circular referrence: {0} ->", id);
                                    throw new CircularReferrenceException(msg);
                                }
                            }
                            else
                            {
                                sid = _ref.ID;
                            }
                        }

                        // Children of a named reference are expanded only the first time that name
                        // is seen. In "A = B + B", B's subtree is walked once; unnamed nodes are
                        // always expanded.
                        if (sid == "" || !visited.ContainsKey(sid))
                        {
                            foreach (ValueRef c in v.Children)
                            {
                                vs.Push(c);
                            }
                        }

                        if (sid != "")
                        {
                            visited[sid] = sid;
                        }
                    }
                }
                catch (CircularReferrenceException ex)
                {
                    Tracing.ErrorTrace("ScriptInterpreter.AssignLocal(), Error: {0}", ex);
                    RegisterError(vref, ex.Message);
                    return;
                }
            }

            cfg = PlotConfig.Empty;

            // The cycle check already compared against the upper-cased ID, so storing under the
            // upper-cased key keeps both consistent.
            id = id.ToUpper();

            mTrace.InfoTrace("ScriptInterpreter.AddValueRef(), ID: {0}, vref: {1}, plotcfg: {2}", id, vref, cfg);

            if (vref is NumValueRef)
            {                
                Function f = new Function(id, mFunctions.Count, vref as NumValueRef, cfg);
               
                Function oldFunc = null;

                // Keeps one Function per ID: the earlier one is removed and the new one appended,
                // so the list order follows each ID's latest assignment.
                foreach (Function func in mFunctions)
                {
                    if (func.ID == id)
                    {
                        oldFunc = func;
                        break;
                    }
                }

                if (oldFunc != null)
                {
                    mFunctions.Remove(oldFunc);
                }

                mFunctions.Add(f);
            }
            else if(vref is ISummaryFunction)
            {
                mSummaries.Add(vref as ISummaryFunction);
                mTrace.InfoTrace("ScriptInterpreter.AddValueRef(), Added Summary ID: {0}, vref: {1}", id, vref);
            }

            // Values of every kind are stored, not only functions and summaries, so later
            // references to the ID resolve.
            mLocals[id] = vref;
        } 
        
        /// <summary>
        /// Turns a plot statement into field names. References to named values contribute their
        /// IDs. Any other expression is first stored under a fresh anonymous ID through
        /// AddValueRef, and that ID is plotted. Plotting X with an inline expression gives Fields
        /// {"X", "~V1"}. Because this adds a plot, PostProcessScript then skips its automatic
        /// plots.
        /// </summary>
        private void AddPlotFunction(ValueRef vref)
        {
            IPlotFunction pff = vref as IPlotFunction;

            if (pff == null)
            {
                return;
            }

            PlotConfig cfg = pff.PlotConfig;

            List<string> args = new List<string>();

            foreach (ValueRef v in pff.ValRefs)
            {
                if (v is REF)
                {
                    string id = ((REF)v).ID;
                    args.Add(id);
                }
                else if (v is LOCALVAL)
                {
                    string id = ((LOCALVAL)v).ID;
                    args.Add(id);
                }
                else if (v is LOCALVALNUM)
                {
                    string id = ((LOCALVALNUM)v).ID;
                    args.Add(id);
                }
                else if (v is LOCALVALCOLOR)
                {
                    string id = ((LOCALVALCOLOR)v).ID;
                    args.Add(id);
                }
                else
                {
                    string id = GetAnonID();

                    AddValueRef(id, v);
                    args.Add(id);
                }
            }

            cfg.Fields = args.ToArray();
            mPlotFunctions.Add(cfg);
        }

        /// <summary>
        /// For a defined ID without an offset, returns a numeric, color or generic wrapper that
        /// looks the value up by ID. A numeric value with an offset is wrapped in an OFFSET over
        /// the stored value itself. A non-numeric value ignores the offset and is returned
        /// directly. An undefined ID becomes a forward REF, recorded for PostProcessScript.
        /// </summary>
        public ValueRef GetLocalValueRef(Range<int> tokenIndexRange, string id, ValueRef offsetval)
        {
            id = id.ToUpper();
            ValueRef val;

            if (mLocals.TryGetValue(id, out val))
            {
                if (offsetval == null)
                {
                    if (val is NumValueRef)
                    {
                        return new LOCALVALNUM(new ScriptContext(this, mBarSeries, tokenIndexRange), id);
                    }
                    else if (val is ColorValueRef)
                    {
                        return new LOCALVALCOLOR(new ScriptContext(this, mBarSeries, tokenIndexRange), id);
                    }

                    return new LOCALVAL(new ScriptContext(this, mBarSeries, tokenIndexRange), id);
                }

                if (val is NumValueRef)
                {
                    // The offset is type-checked only for numeric locals, and a bad offset is both
                    // registered and traced.
                    if (!(offsetval is NumValueRef))
                    {
                        RegisterError(tokenIndexRange, "Offset value must be numeric.");
                        Tracing.ErrorTrace("ScriptInterpreter.GetLocalValueRef(), Offset value is non-numeric.");
                        return Value.Empty;
                    }

                    return new OFFSET((NumValueRef)val, (NumValueRef)offsetval);
                }

                return val; 
            }
            else 
            {
                // A missing or non-numeric offset on a forward reference becomes 0, which
                // AddValueRef's cycle check treats as a direct self-reference.
                if (!(offsetval is NumValueRef))
                {
                    offsetval = new NumValue(0.0);
                }

                mDeferredLocalRefs.Add(new LocalVarRef(id, tokenIndexRange));
                return new REF(new ScriptContext(this, mBarSeries, tokenIndexRange), id, offsetval as NumValueRef);
            }
        }

        /// <summary>
        /// Returns the smallest "~V" + n with n ≥ 1 not yet used as a local; if ~V1 and ~V2 exist,
        /// it returns ~V3. The ID is only reserved once AddValueRef stores a value under it.
        /// </summary>
        private string GetAnonID()
        {
            int i = 1;
            string id = "~V" + i;

            while (mLocals.ContainsKey(id))
            {
                i++;
                id = "~V" + i;
            }

            return id;
        }

        /// <summary>
        /// The offset must be numeric. NIL and NULL, in any case, stand for an empty numeric value.
        /// The store builds the field from the series and offset; an unknown or non-numeric result
        /// is traced and replaced by NumValue.Empty, with no script error.
        /// </summary>
        public NumValueRef CreateNumericField(string id, ValueRef offset)
        {
            if (!(offset is NumValueRef))
            {
                Tracing.ErrorTrace("ScriptInterpreter.CreateNumericField(), Index is non-numeric.");
                return NumValue.Empty;
            }

            if (id.ToUpper() == "NIL" || id.ToUpper() == "NULL")
            {
                return NumValue.Empty;
            }

            ValueRef fref = FunctionStore.Instance.CreateField(id, new object[] { mBarSeries, (NumValueRef)offset });

            if (fref == null)
            {
                Tracing.ErrorTrace("ScriptInterpreter.CreateNumericField(), Unrecognized field: '{0}'", id);
                return NumValue.Empty;
            }
            
            if (!(fref is NumValueRef))
            {
                Tracing.ErrorTrace("ScriptInterpreter.CreateNumericField(), Non-numeric field: '{0}'", id);
                return NumValue.Empty;
            }

            // Each field adds its properties to the script-wide flags, which are never cleared
            // during compilation.
            mScriptProperties |= fref.ScriptProperties;

            mTrace.InfoTrace("ScriptInterpreter.CreateNumericField(), Created field, id: {0}, offset: {1}", id, offset.GetIntValue(0));
            return fref as NumValueRef;
        }

        /// <summary>
        /// Like CreateNumericField but accepts any field type and has no NIL or NULL shortcut.
        /// </summary>
        public ValueRef CreateNonNumericField(string id, ValueRef offset)
        {
            if (!(offset is NumValueRef))
            {
                Tracing.ErrorTrace("ScriptInterpreter.CreateNonNumericField(), Index is non-numeric.");
                return NumValue.Empty;
            }

            ValueRef fref = FunctionStore.Instance.CreateField(id, new object[] { mBarSeries, (NumValueRef)offset });

            if (fref == null)
            {
                Tracing.ErrorTrace("ScriptInterpreter.CreateNonNumericField(), Unrecognized field: '{0}'", id);
                return NumValue.Empty;
            }

            mScriptProperties |= fref.ScriptProperties;

            mTrace.InfoTrace("ScriptInterpreter.CreateNonNumericField(), Created field, id: {0}, offset: {1}", id, offset.GetIntValue(0));
            return fref;
        }

        /// <summary>
        /// A COLOR lookup resolves a known color name, and any other lookup parses a
        /// case-insensitive member of the enum that the store registers under that ID. Unknown
        /// lookups and invalid values register an error on the span and return Value.Empty.
        /// </summary>
        public ValueRef GetLookupValue(Range<int> tokenIndexRange, string id, string val)
        {
            if (id.ToUpper() == "COLOR")
            {
                Color colorVal = Color.Black;

                colorVal = Color.FromName(val);

                // Color.FromName does not throw for an unknown name but returns a color whose ARGB
                // is 0; that case is reported and Black is used instead.
                if (colorVal.ToArgb() == 0)
                {
                    colorVal = Color.Black;
                    RegisterError(tokenIndexRange, string.Format("'{0}' is not a valid Color value.", val));
                }

                return new ColorValue(colorVal);
            }

            Type enumType = FunctionStore.Instance.GetEnumType(id);

            if (enumType == null || !enumType.IsEnum)
            {
                RegisterError(tokenIndexRange, string.Format("'{0}' is not recognized lookup value.", id));                               
            }
            else
            {
                try
                {
                    object enumVal = Enum.Parse(enumType, val, true);

                    if (enumVal != null)
                    {
                        return new Value(enumVal);
                    }
                    else
                    {
                        RegisterError(tokenIndexRange, string.Format("'{0}' is not a valid value for lookup '{1}'.", val, id));
                    }
                }
                catch
                {
                    RegisterError(tokenIndexRange, string.Format("'{0}' is not a valid value for lookup '{1}'.", val, id));
                }
            }

            return Value.Empty;
        }

        /// <summary>
        /// Rejects a non-numeric period count. The computation's last argument is the period's
        /// integer value, or 0 when it has none. Each call registers a new computation under a
        /// fresh key, so Reset and Update reach it.
        /// </summary>
        public NumValueRef GetRSI(ValueRef periods)
        {
            if (periods == null || !(periods is NumValueRef))
            {
                Tracing.ErrorTrace("ScriptInterpreter.GetRSI(), Invalid value for 'periods' argument.");
                return NumValue.Empty;
            }

            string id = Guid.NewGuid().ToString();
            COMP comp = null;

            if (mLocalComps.TryGetValue(id, out comp))
            {
                return comp;
            }

            BarRSI rsi = new BarRSI(mBarSeries, periods as NumValueRef);
            comp = new COMP(mBarSeries, rsi, periods.GetIntValue(0).HasValue ? periods.GetIntValue(0).Value : 0);

            mLocalComps.Add(id, comp);
            return comp;            
        }

        public NumValueRef GetSAR(ValueRef af, ValueRef maxaf)
        {
            if (!af.GetDoubleValue(0).HasValue || !maxaf.GetDoubleValue(0).HasValue)
            {
                return NumValue.Empty;
            }

            // The round-trip "R" format keeps distinct doubles on distinct keys; 0.02 and 0.2 give
            // "sar.0.02.0.2". Calls with the same two factors share one computation.
            string id = string.Format("sar.{0:R}.{1:R}", af.GetDoubleValue(0).Value, maxaf.GetDoubleValue(0).Value);
            COMP comp = null;

            if (mLocalComps.TryGetValue(id, out comp))
            {
                return comp;
            }

            ParabolicSAR f = new ParabolicSAR(mBarSeries, af.GetDoubleValue(0).Value, maxaf.GetDoubleValue(0).Value);
            comp = new COMP(mBarSeries, f, 0);

            mLocalComps.Add(id, comp);
            return comp;
        }

        /// <summary>
        /// A single true-range computation is shared by every TR call in the script.
        /// </summary>
        public NumValueRef GetTrueRange()
        {
            string id = string.Format("TrueRange");
            COMP comp = null; 

            if (mLocalComps.TryGetValue(id, out comp))
            {
                return comp;
            }

            BarTR f = new BarTR(mBarSeries);
            comp = new COMP(mBarSeries, f, 0);

            mLocalComps.Add(id, comp);
            return comp;
        }

        public NumValueRef GetBuyPr()
        {
            string id = string.Format("BuyP");
            COMP comp = null;

            if (mLocalComps.TryGetValue(id, out comp))
            {
                return comp;
            }

            // Buy and sell each get their own BarTR instance and cache key and read the BP or SP
            // column of its data definition, so they do not share the TR entry.
            BarTR f = new BarTR(mBarSeries);
            comp = new COMP(mBarSeries, f, f.DataDefinition["BP"], 0);

            mLocalComps.Add(id, comp);
            return comp;
        }

        public NumValueRef GetSellPr()
        {
            string id = string.Format("SellP");
            COMP comp = null;

            if (mLocalComps.TryGetValue(id, out comp))
            {
                return comp;
            }

            BarTR f = new BarTR(mBarSeries);
            comp = new COMP(mBarSeries, f, f.DataDefinition["SP"], 0);

            mLocalComps.Add(id, comp);
            return comp;
        }

        /// <summary>
        /// Every period must have an integer value. Periods 7, 14 and 28 give key "ult.7.14.28",
        /// and the last argument is the largest period, 28.
        /// </summary>
        public NumValueRef GetULT(ValueRef periods1, ValueRef periods2, ValueRef periods3)
        {
            if (!periods1.GetIntValue(0).HasValue || !periods2.GetIntValue(0).HasValue || !periods3.GetIntValue(0).HasValue)
            {
                return NumValue.Empty;
            }

            int p1 = periods1.GetIntValue(0).Value;
            int p2 = periods2.GetIntValue(0).Value;
            int p3 = periods3.GetIntValue(0).Value;

            string id = string.Format("ult.{0}.{1}.{2}", p1, p2, p3);
            COMP comp = null;

            if (mLocalComps.TryGetValue(id, out comp))
            {
                return comp;
            }

            UltimateOscillator f = new UltimateOscillator(mBarSeries, p1, p2, p3);
            comp = new COMP(mBarSeries, f, Math.Max(p1, Math.Max(p2,p3)));

            mLocalComps.Add(id, comp);
            return comp;
        }

        /// <summary>
        /// A leading "#" is parsed as HTML hex notation and anything else as a known color name.
        /// Parse exceptions are caught and leave Black. An unknown name does not throw, so it
        /// returns a color with ARGB 0 rather than Black.
        /// </summary>
        public Color GetColorValue(string name)
        {
            Color c = Color.Black;

            try
            {
                name = name.Trim();

                if (name.StartsWith("#"))
                {
                    c = ColorTranslator.FromHtml(name);
                }
                else
                {
                    c = Color.FromName(name);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ScriptInterpreter.GetColorValue(), Error: {0}", ex);
            }

            return c;
        }

        /// <summary>
        /// Trims whitespace, then every leading and trailing double quote: `  "abc"  ` becomes abc
        /// and `""x""` becomes x, while inner quotes stay.
        /// </summary>
        public string DeQuoteText(string text)
        {
            text = text.Trim();
            text = text.TrimStart('\"');
            text = text.TrimEnd('\"');

            return text;
        }

        /// <summary>
        /// Returns NumValue.Empty for blank or unparseable text.
        /// </summary>
        public NumValueRef GetNumValue(string sval, bool neg)
        {
            sval = sval.Trim();

            if (string.IsNullOrEmpty(sval))
            {
                return NumValue.Empty;
            }

            // A "0x" prefix in either case is read as a hexadecimal int, so "0x1F" gives 31; the
            // result is returned without applying neg.
            if(sval.ToUpper().StartsWith("0X"))
            {
                int v = 0;

                if(int.TryParse(sval.Substring(2), System.Globalization.NumberStyles.HexNumber, null, out v))
                {
                    return new NumValue((double)v);
                }
                else
                {
                    return NumValue.Empty;
                }
            }

            double val = 0;

            // NumberStyles.Any with invariant formatting accepts thousands separators and
            // exponents, so "1,000.5" gives 1000.5, or -1000.5 when neg is set.
            if (double.TryParse(sval, System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, out val))
            {
                return new NumValue(neg ? -1.0 * val : val);
            }

            return NumValue.Empty;
        }

        public bool ConfigUpdated { get; set; }

        /// <summary>
        /// Upper-cases every character the lexer looks at, so rules written for upper case match
        /// input in any case.
        /// </summary>
        private class CaseInsensitiveStringStream : ANTLRStringStream
        {
            public CaseInsensitiveStringStream(char[] data, int numberOfActualCharsInArray)
                : base(data, numberOfActualCharsInArray)
            {
            }

            public CaseInsensitiveStringStream() : base()
            {                
            }

            public CaseInsensitiveStringStream(string input) : base(input)
            {
            }

            /// <summary>
            /// LA(0) is undefined and yields 0. A negative i is shifted by one so that LA(-1) reads
            /// data[p - 1]: with p = 3, LA(1) reads data[3] and LA(-1) reads data[2]. Positions at
            /// or past n yield end-of-file.
            /// </summary>
            public override int LA(int i)
            {
                if (i == 0)
                {
                    return 0; // undefined
                }

                if (i < 0)
                {
                    i++; // e.g., translate LA(-1) to use offset i=0; then data[p+0-1]
                }

                if ((p + i - 1) < n)
                {
                    return (int)char.ToUpperInvariant(data[p + i - 1]);
                }

                return CharStreamConstants.EndOfFile;
            }
        }

        /// <summary>
        /// Thrown only inside AddValueRef's cycle walk and caught there, where its message becomes
        /// a script error.
        /// </summary>
        public class CircularReferrenceException : Exception
        {
            public CircularReferrenceException(string message) : base(message)
            {
            }
        }
    }
}
