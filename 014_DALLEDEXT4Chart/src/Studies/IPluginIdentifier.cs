/*
 * Exposes a plug-in's string MetaID.
 */
namespace DALLEDEX.T4Chart.Studies {
    using System.ComponentModel.Composition;

    interface IPluginIdentifier {
        string MetaID { get; }
    }

}
