/*
 * Defines run conditions that report their kind and validate themselves, passing error messages to
 * a caller-supplied callback.
 */
using System;

namespace DALLEDEX.Automation.TaskDef.RunConditions
{
    public interface IRunCondition
    {
        RunConditionType RunConditionType { get; }
        void Validate(Action<string> reportError);
    }

    public enum RunConditionType
    {
        MarketMode,
        Time
    }
}
