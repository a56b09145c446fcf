/*
 * Tests that automation task definitions and their parts survive JSON serialization, using the
 * settings from AutomationTaskDef.GetJsonSerializerSettings. MarketAlert builds a fresh alert task
 * that several tests start from. RoundTrip writes a value, reads it back and writes the copy
 * again, so a test can compare the two texts. Other tests check which properties are written only
 * in some cases, the text a comparison trigger builds from its inputs, validation messages and
 * indented output.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using DALLEDEX;
using DALLEDEX.Automation.Alerts;
using DALLEDEX.Automation.TaskDef;
using DALLEDEX.Automation.TaskDef.Actions;
using DALLEDEX.Automation.TaskDef.Inputs;
using DALLEDEX.Automation.TaskDef.Resets;
using DALLEDEX.Automation.TaskDef.RunConditions;
using DALLEDEX.Automation.TaskDef.Triggers;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

public class AutomationTests
{
    /// <summary>
    /// Each call returns a new task, so a test that changes it leaves the others untouched. The
    /// task has a market alert, two actions of different kinds and one extra config entry.
    /// </summary>
    private static AutomationTaskDef MarketAlert()
    {
        var def = new AutomationTaskDef("TASK-1", AutomationTaskType.Alert)
        {
            MarketAlertConfig = new MarketAlertConfig
            {
                ExchangeID = "CME_Eq",
                ContractID = "ES",
                MarketID = "XCME_Eq ES (H27)",
                AlertOn = MarketAlertConfig.MarketValue.LastTradePrice,
                PriceComparison = MarketAlertConfig.PriceCompare.RisesAbove,
                TargetPrice = new Price(4500.25m),
                Description = "ES last above 4500.25",
            },
            AlertDetailConfig = new AlertDetailConfig { RunTillCancelled = false, AlertColor = Color.Red },
        };
        // Actions are added through AddItem, keyed by the property's name.
        // AlertTaskGoesToJsonAndBackEqual expects the email action first and the SMS action
        // second, so keep this order.
        def.AlertDetailConfig.AddItem(nameof(AlertDetailConfig.Actions), new AlertActionConfig { Action = ActionType.EmailAlert, EmailAddress = "trader@example.com" });
        def.AlertDetailConfig.AddItem(nameof(AlertDetailConfig.Actions), new AlertActionConfig { Action = ActionType.SMSAlert, PhoneNumber = "5551234" });
        def.ExConfig["Source"] = "Ladder";
        return def;
    }

    /// <summary>
    /// Both directions use the same settings. json is the first text and again is the text of the
    /// copy, so equal texts show nothing was lost or changed on the way.
    /// </summary>
    private static T RoundTrip<T>(T value, out string json, out string again)
    {
        var settings = AutomationTaskDef.GetJsonSerializerSettings();
        json = JsonConvert.SerializeObject(value, settings);
        var back = JsonConvert.DeserializeObject<T>(json, settings);
        again = JsonConvert.SerializeObject(back, settings);
        return back;
    }

    [Fact]
    public void AlertTaskGoesToJsonAndBackEqual()
    {
        var def = MarketAlert();
        string json = def.ToJson();

        var back = AutomationTaskDef.FromJSON(json);

        // Comparing the whole texts catches any property lost or altered, not only the fields
        // checked one by one below.
        Assert.Equal(json, back.ToJson());
        Assert.Equal("TASK-1", back.TaskID);
        Assert.Equal(AutomationTaskType.Alert, back.TaskType);
        Assert.Equal(new Price(4500.25m), back.MarketAlertConfig.TargetPrice);
        Assert.Equal(MarketAlertConfig.PriceCompare.RisesAbove, back.MarketAlertConfig.PriceComparison);
        Assert.False(back.AlertDetailConfig.RunTillCancelled);
        // The colours are compared by their ARGB value, because Color equality also compares the
        // name, which a colour read back need not keep.
        Assert.Equal(Color.Red.ToArgb(), back.AlertDetailConfig.AlertColor.ToArgb());
        Assert.Equal(new[] { "Email: trader@example.com", "SMS: 5551234" }, back.AlertDetailConfig.Actions.Select(a => a.ToString()));
        Assert.Equal("Ladder", back.ExConfig["Source"]);
        // No chart section was set, so none is written or read back.
        Assert.Null(back.ChartAlertConfig);
        Assert.DoesNotContain("ChartAlertConfig", json);
        // Enums travel by name.
        Assert.Contains("\"TaskType\":\"Alert\"", json);
        Assert.Contains("\"AlertOn\":\"LastTradePrice\"", json);
    }

    [Fact]
    public void MarketAlertWritesOnlyTheCompareAndTargetOfWhatItWatches()
    {
        // The config watches bid volume, so only the volume target should be written; the price
        // target is set too, and its absence shows it is dropped.
        var cfg = new MarketAlertConfig { AlertOn = MarketAlertConfig.MarketValue.BidVolume, TargetVolume = 50, TargetPrice = new Price(10m) };
        var obj = JObject.Parse(JsonConvert.SerializeObject(cfg, AutomationTaskDef.GetJsonSerializerSettings()));

        Assert.Equal(50, (int)obj["TargetVolume"]);
        // The bid and offer volume comparison is written even though it is never set here, because
        // it belongs to the value being watched.
        Assert.NotNull(obj["BidOfferVolumeComparison"]);
        Assert.Null(obj["PriceComparison"]);
        Assert.Null(obj["TargetPrice"]);
        Assert.Null(obj["TradedVolumeComparison"]);

        // The email address is only written for an email action, the phone for an SMS action.
        var email = JObject.Parse(JsonConvert.SerializeObject(new AlertActionConfig { Action = ActionType.EmailAlert, EmailAddress = "a@b", PhoneNumber = "1" }));
        Assert.NotNull(email["EmailAddress"]);
        Assert.Null(email["PhoneNumber"]);
        var sms = JObject.Parse(JsonConvert.SerializeObject(new AlertActionConfig { Action = ActionType.SMSAlert, EmailAddress = "a@b", PhoneNumber = "1" }));
        Assert.Null(sms["EmailAddress"]);
        Assert.NotNull(sms["PhoneNumber"]);
    }

    [Fact]
    public void TaskGrammarGoesToJsonAndBackEqual()
    {
        string json, again;

        // Inputs
        var market = RoundTrip(new MarketInputDef { Alias = "m", ExchangeID = "CME", ContractID = "ES", MarketID = "ESH7", Delayed = true }, out json, out again);
        Assert.Equal(json, again);
        // The InputID is built from the exchange, contract and market IDs plus the Delayed flag,
        // as the expected text shows.
        Assert.Equal("market[CME::ES::ESH7'Delayed]", market.InputID);
        // Json.NET reads 4500 back as 4500.0 (same value, one decimal place), so the user value is
        // compared by value rather than by its text.
        var user = RoundTrip(new UserValueInput { Alias = "u", Value = 4500m, IsMarketPrice = true }, out json, out again);
        Assert.Equal(4500m, user.Value);
        Assert.True(user.IsMarketPrice);
        Assert.Equal("u", user.Alias);

        // Triggers
        var trigger = RoundTrip(new ComparisonTriggerDef
        {
            TriggerID = "t1",
            Comparison = ComparisonTriggerDef.ValueCompare.RisesAbove,
            ValueA = new TriggerValue { RefAlias = "m", InputValue = "LastTradePrice" },
            ValueB = new TriggerValue { RefAlias = "u" },
        }, out json, out again);
        Assert.Equal(json, again);
        Assert.Contains("\"Comparison\":\"RisesAbove\"", json);
        // A trigger value's text is its input alias and its input value, joined by a dot.
        Assert.Equal("m.LastTradePrice", trigger.ValueA.ToString());

        // Actions
        Assert.Equal(RoundTrip(new EmailAction { ActionID = "a1", EmailAddress = "x@y", Message = "hit" }, out json, out again).EmailAddress, "x@y");
        Assert.Equal(json, again);
        Assert.Equal(RoundTrip(new SMSAction { ActionID = "a2", CountryCode = "US", PhoneNumnber = "5551234", Message = "hit" }, out json, out again).PhoneNumnber, "5551234");
        Assert.Equal(json, again);

        // Run conditions
        var modes = RoundTrip(new MarketModeRunCondition { RunModes = new List<MarketMode> { MarketMode.Open, MarketMode.PreOpen } }, out json, out again);
        Assert.Equal(json, again);
        // The run modes come back in the order they were given.
        Assert.Equal(new List<MarketMode> { MarketMode.Open, MarketMode.PreOpen }, modes.RunModes);

        // Resets
        var reset = new ResetDef { ResetID = "r1" };
        reset.ValueResets.Add(new ValueReset { Value = new TriggerValue { RefAlias = "u" }, Increment = 0.25m });
        var resetBack = RoundTrip(reset, out json, out again);
        Assert.Equal(json, again);
        // Single also checks that the reset holds exactly one value reset after the round trip.
        Assert.Equal(0.25m, resetBack.ValueResets.Single().Increment);
    }

    [Fact]
    public void ComparisonDescribesItsInputs()
    {
        var inputs = new Dictionary<string, IInputDef>
        {
            ["m"] = new MarketInputDef { Alias = "m", ExchangeID = "CME", ContractID = "ES", MarketID = "ESH7" },
            ["u"] = new UserValueInput { Alias = "u", Value = 4500m },
        };
        // Returns null for an unknown alias, which makes GetDescription fall back to the raw
        // reference.
        Func<string, IInputDef> find = a => inputs.TryGetValue(a, out var i) ? i : null;
        var trigger = new ComparisonTriggerDef
        {
            Comparison = ComparisonTriggerDef.ValueCompare.HitsFromBelow,
            ValueA = new TriggerValue { RefAlias = "m", InputValue = "x" },
            ValueB = new TriggerValue { RefAlias = "u" },
        };

        // A resolved user input shows its value (4500), and the comparison name is split into
        // words around it.
        Assert.Equal("m.x Hits 4500 From Below", trigger.GetDescription(find));
        // An unknown input falls back to the raw reference.
        trigger.ValueB.RefAlias = "missing";
        // When B's alias is not found, the comparison is shown by its enum name and the sentence
        // ends with a period.
        Assert.Equal("m.x HitsFromBelow missing.", trigger.GetDescription(find));
    }

    [Fact]
    public void MarketInputReportsEachMissingID()
    {
        var errors = new List<string>();
        // Only ContractID is set. The errors.Add callback collects one message for each empty ID,
        // ExchangeID first and then MarketID.
        new MarketInputDef { ContractID = "ES" }.Validate(errors.Add);
        Assert.Equal(new[] { "ExchangeID is empty.", "MarketID is empty." }, errors);
    }

    [Fact]
    public void PrettyJsonIsIndentedAndReadsBack()
    {
        var def = MarketAlert();
        string pretty = def.ToPrettyJson();

        // The text is split on both kinds of line ending, so the check holds whichever newline the
        // serializer writes.
        var lines = pretty.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None);
        Assert.True(lines.Length > 10);
        // Top-level properties are indented by two spaces.
        Assert.Contains("  \"TaskID\": \"TASK-1\",", lines);
        Assert.Contains("  \"TaskType\": \"Alert\",", lines);

        var back = AutomationTaskDef.FromJSON(pretty);
        // Reading the indented text back gives the same compact JSON as the original task.
        Assert.Equal(def.ToJson(), back.ToJson());
    }

    [Fact]
    public void ChartAlertWritesItsEventOnceChosen()
    {
        var cfg = new ChartAlertConfig { ExchangeID = "CME", ContractID = "ES", MarketID = "ESH7" };
        var settings = AutomationTaskDef.GetJsonSerializerSettings();
        // While Event is unset, no Event property is written.
        Assert.Null(JObject.Parse(JsonConvert.SerializeObject(cfg, settings))["Event"]);

        cfg.Event = new ValueEventItem(ComparisonTriggerDef.ValueCompare.Crosses, "Crosses");
        var json = JsonConvert.SerializeObject(cfg, settings);
        var back = JsonConvert.DeserializeObject<ChartAlertConfig>(json, settings);

        // The event is rebuilt from its compare value, keeps the display text passed to it and
        // writes Compare by name.
        Assert.Equal(ComparisonTriggerDef.ValueCompare.Crosses, back.Event.Compare);
        Assert.Equal("Crosses", back.Event.ToString());
        Assert.Contains("\"Compare\":\"Crosses\"", json);
    }

    [Fact]
    public void TradedVolumeAlertKeepsItsTargetPrice()
    {
        var def = MarketAlert();
        // With bid volume the target price is dropped, but with traded volume it is kept through
        // the round trip.
        def.MarketAlertConfig.AlertOn = MarketAlertConfig.MarketValue.TradedVolume;

        Assert.Equal(new Price(4500.25m), AutomationTaskDef.FromJSON(def.ToJson()).MarketAlertConfig.TargetPrice);
    }
}
