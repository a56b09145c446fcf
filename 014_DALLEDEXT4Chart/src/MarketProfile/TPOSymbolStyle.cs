/*
 * Drawing style for TPO symbols: letters or blocked letters.
 */
namespace DALLEDEX.T4Chart.MarketProfile {
    enum TPOSymbolStyle {
        Letters,
        BlockedLetters
    }
}
