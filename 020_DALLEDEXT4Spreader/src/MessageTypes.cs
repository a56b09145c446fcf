using DALLEDEX.Messages;

namespace DALLEDEX.T4Spreader
{
    /// <summary>
    /// The message types the spreader tells apart by name: MSGORDERUPDATED is a complete order
    /// update (MsgOrderUpdateD), as opposed to the status, trade and trade-leg updates.
    /// </summary>
    internal static class MessageTypes
    {
        public const MessageType MSGORDERUPDATED = MessageType.OrderUpdateSingleD;
    }

    /// <summary>
    /// Label with a level: the spreader's traces of warnings carry the level before the text.
    /// </summary>
    internal static class MarketDataEditorExtensions
    {
        public static void Label(this MarketDataEditor poEditor, string psText, string psLevel)
        {
            poEditor.Label(string.IsNullOrEmpty(psLevel) ? psText : psLevel + ": " + psText);
        }
    }
}
