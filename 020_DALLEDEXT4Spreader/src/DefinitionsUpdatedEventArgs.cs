/*
 * Event data that pairs a SpreadDefinition with whether it was new, updated or deleted. Both
 * fields are readonly and are fixed by the constructor.
 */
using System;
using DALLEDEX.T4Spreader.Defintion;

namespace DALLEDEX.T4Spreader
{

    public class DefinitionsUpdatedEventArgs : EventArgs
    {
        public enum UpdateType : int
        {
            New,
            Updated,
            Deleted
        }

        public readonly UpdateType Update;
        /// <summary>
        /// The constructor overwrites this null initializer, so Definition is null only when the
        /// caller passes null.
        /// </summary>
        public readonly SpreadDefinition Definition = null;


        public DefinitionsUpdatedEventArgs(SpreadDefinition def, UpdateType update)
        {
            Definition = def;
            Update = update;
        }
    }
}
