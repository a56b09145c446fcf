/*
 * Triggers have an ID and a kind; the enums list trigger kinds and the methods for combining
 * compound triggers.
 */
using System;
using DALLEDEX.Automation.TaskDef.Inputs;

namespace DALLEDEX.Automation.TaskDef.Triggers
{
    public interface ITriggerDef
    {
        string TriggerID { get; }

        TriggerType TriggerType { get; }

        /// <summary>
        /// The inputs callback looks up an input definition by string.
        /// </summary>
        string GetDescription(Func<string, IInputDef> inputs);
    }

    public enum TriggerType
    {
        Comparison,
        Compound,
        Accumulator,
        Change,
        Expression
    }

    public enum CompoundMethod
    {
        And,
        Or,
        Serial
    }
}
