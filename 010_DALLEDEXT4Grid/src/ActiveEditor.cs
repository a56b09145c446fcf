/*
 * Holds a single grid editor in a read-only field.
 */
using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Grid
{
    class ActiveEditor
    {
        public readonly IGridEditor Editor;
        public ActiveEditor(IGridEditor e) {
            Editor = e;
        }
    }
}
