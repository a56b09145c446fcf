/*
 * Turns a SUMMARY call into a string-valued node: the first argument is a label and the rest are
 * the values to summarise, all kept in a SummaryConfig. GetValue asks that config for the text at
 * a given index.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class SUMMARY : ValueRef, ISummaryFunction
    {
        SummaryConfig mSummaryConfig;

        public SUMMARY(ScriptContext context, params ValueRef[] args)
        {
            // The label must be present and typed string. SUMMARY("Avg", a, b) passes, while
            // SUMMARY() or a numeric first argument fails.
            var labelok = args.Length > 0 && args[0].Type == typeof(string);
            if (!labelok)
            {
                // On failure an error is registered over the whole call's token range, and a
                // config labelled "empty" with null values is built instead.
                context.ScriptInterpreter.RegisterError(context.TokenIndexRange, "First argument to SUMMARY function must be a string.");
                mSummaryConfig = new SummaryConfig(new Value("empty"), null);
            }
            else
            {
                List<ValueRef> list = new List<ValueRef>();
                // The values start at index 1; for SUMMARY("Avg", a, b) the list is [a, b].
                for (int i = 1; i < args.Length; ++i)
                {
                    list.Add(args[i]);
                }

                mSummaryConfig = new SummaryConfig(args[0], list);
            }
        }

        #region Accessors

        public override ValueRef[] Children
        {
            get
            {
                List<ValueRef> v = new List<ValueRef>();
                // The label comes first, then the values in call order.
                v.Add(mSummaryConfig.Label);
                v.AddRange(mSummaryConfig.Values);
                return v.ToArray();
            }
        }
        public SummaryConfig SummaryConfig { get { return mSummaryConfig; } }
        #endregion

        public override Type Type
        {
            get { return typeof(string); }
        }

        public override object GetValue(int index)
        {
            // The text for each index is produced by the SummaryConfig, not by this node.
            return mSummaryConfig.GetSummaryText(index);
        }

    }
}
