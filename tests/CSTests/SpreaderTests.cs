using System.Linq;
using System.Xml;
using DALLEDEX;
using DALLEDEX.T4Spreader;
using DALLEDEX.T4Spreader.Defintion;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// 020 Spreader: strategy definitions (legs, validation, formula, copy, XML form).
    /// </summary>
    public class SpreaderTests
    {
        private static SpreadDefinition TwoLegSpread(string id = "S/TEST1")
        {
            SpreadDefinition def = new SpreadDefinition(id) { Description = "ES-NQ" };
            def.AddLeg(new SpreadLegDefinition("CME_Eq", "ES") { LegSide = BuySell.Buy, TradeRatio = 1 });
            def.AddLeg(new SpreadLegDefinition("CME_Eq", "NQ") { LegSide = BuySell.Sell, TradeRatio = 2 });
            return def;
        }

        [Fact]
        public void TwoLegSpreadIsValidAndWrittenWithItsLegs()
        {
            SpreadDefinition def = TwoLegSpread();

            Assert.Equal("", def.Validate);
            Assert.Equal("L1 - L2", def.StrategyFormula);
            Assert.All(def.Legs, l => Assert.Same(def, l.OwnerStrategy));

            XmlDocument doc = new XmlDocument();
            doc.LoadXml(def.ToXML());
            XmlElement spread = doc.DocumentElement;
            Assert.Equal("S/TEST1", spread.GetAttribute("id"));
            Assert.Equal("ES-NQ", spread.GetAttribute("Description"));
            var legs = spread.SelectNodes("Leg").Cast<XmlElement>().ToList();
            Assert.Equal(new[] { "ES", "NQ" }, legs.Select(l => l.GetAttribute("ContractID")));
            Assert.Equal(new[] { "Buy", "Sell" }, legs.Select(l => l.GetAttribute("LegSide")));
            Assert.Equal("2", legs[1].GetAttribute("TradeRatio"));
            Assert.NotNull(spread.SelectSingleNode("BackOut"));
        }

        [Fact]
        public void ValidationNamesTheFirstBrokenRule()
        {
            Assert.Equal(SpreadDefinitionValidationResult.NoLegs, SpreadDefinition.ValidateSpread(new SpreadDefinition("S/EMPTY"), false));

            SpreadDefinition sameMarket = new SpreadDefinition("S/SAME");
            sameMarket.AddLeg(new SpreadLegDefinition("CME_Eq", "ES", "ESZ6"));
            sameMarket.AddLeg(new SpreadLegDefinition("CME_Eq", "ES", "ESZ6") { LegSide = BuySell.Sell });
            Assert.Equal(SpreadDefinitionValidationResult.LegsWithSameMarket, SpreadDefinition.ValidateSpread(sameMarket, false));
            Assert.Equal("One or more legs have the same market", sameMarket.Validate);

            SpreadDefinition calendar = new SpreadDefinition("S/CAL");
            calendar.AddLeg(new SpreadLegDefinition("CME_Eq", "ES"));
            calendar.AddLeg(new SpreadLegDefinition("CME_Eq", "ES") { LegSide = BuySell.Sell });
            Assert.Equal(SpreadDefinitionValidationResult.LegsWithSameMarketForContractId, SpreadDefinition.ValidateSpread(calendar, false));
            calendar.MarketGeneration = MarketGeneration.SequentialCalendars;
            Assert.Equal("", calendar.Validate);

            SpreadDefinition brackets = TwoLegSpread();
            brackets.EnabledAdvancedPricing = true;
            brackets.Legs[0].LegBracket = AssociativeOperator.Open;
            Assert.Equal(SpreadDefinitionValidationResult.LegBracketsUnbalanced, SpreadDefinition.ValidateSpread(brackets, false));
            brackets.Legs[1].LegBracket = AssociativeOperator.Close;
            Assert.Equal("", brackets.Validate);

            SpreadDefinition pricingLeg = TwoLegSpread();
            pricingLeg.QuotationPricingParameters.Leg = 3;
            Assert.Equal(SpreadDefinitionValidationResult.InvalidMarketDetailsLeg, SpreadDefinition.ValidateSpread(pricingLeg, false));
        }

        [Fact]
        public void FormulaFollowsQuotationMethodOperatorsAndMultipliers()
        {
            SpreadDefinition def = TwoLegSpread();
            def.Legs[0].LegMultiplier = 2m;
            Assert.Equal("2*L1 - L2", def.StrategyFormula);

            def.QuotationMethod = QuotationMethod.Ratio;
            Assert.Equal("2*L1 / L2", def.StrategyFormula);

            def.EnabledAdvancedPricing = true;
            def.Legs[1].LegOperator = PricingOperator.Multiplication;
            def.Legs[0].LegBracket = AssociativeOperator.Open;
            def.Legs[1].LegBracket = AssociativeOperator.Close;
            Assert.Equal("(2*L1 * L2)", def.StrategyFormula);

            def.StrategyFormulaOverride = true;
            def.StrategyFormula = "L1*L2";
            Assert.Equal("L1*L2", def.StrategyFormula);
            Assert.Equal(2, def.StrategyOperations.Count);
            Assert.Equal(new[] { 0, 1 }, def.StrategyOperations.Select(o => o.LegIndex));
        }

        [Fact]
        public void CopyIsASeparateStrategyWithEqualLegs()
        {
            SpreadDefinition def = TwoLegSpread();
            def.BackoutStrategy.AtMarketPrice = true;
            SpreadDefinition copy = def.Copy("S/COPY");

            Assert.Equal("S/COPY", copy.SyntheticID);
            Assert.Equal(StrategyCreation.Cloned, copy.Creation);
            Assert.Equal(def.Legs, copy.Legs);
            Assert.All(copy.Legs, l => Assert.Same(copy, l.OwnerStrategy));
            Assert.True(copy.BackoutStrategy.AtMarketPrice);

            copy.Legs[1].LegSide = BuySell.Buy;
            copy.BackoutStrategy.Enabled = false;
            Assert.Equal(BuySell.Sell, def.Legs[1].LegSide);
            Assert.True(def.BackoutStrategy.Enabled);
        }

        [Fact]
        public void AnEditedCopyReportsTheKindOfChange()
        {
            SpreadDefinition def = TwoLegSpread();

            SpreadDefinition sideChanged = def.Copy(def.SyntheticID);
            sideChanged.Legs[1].LegSide = BuySell.Buy;
            Assert.Equal(SpreadChange.MarketDefinition, SpreadChangeAttribute.CompareForChange(def, sideChanged));

            SpreadDefinition backout = def.Copy(def.SyntheticID);
            backout.BackoutStrategy.Enabled = false;
            Assert.Equal(SpreadChange.Execution, SpreadChangeAttribute.CompareForChange(def, backout));

            SpreadDefinition legAdded = def.Copy(def.SyntheticID);
            legAdded.AddLeg(new SpreadLegDefinition("CME_Eq", "YM"));
            Assert.Equal(SpreadChange.Markets, SpreadChangeAttribute.CompareForChange(def, legAdded) & SpreadChange.Markets);

            Assert.Equal(SpreadChange.None, SpreadChangeAttribute.CompareForChange(def, def.Copy(def.SyntheticID)));
        }
    }
}
