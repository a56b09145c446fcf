/*
 * Brackets a batch of changes between BeginUpdate and EndUpdate calls.
 */
namespace DALLEDEX.T4Chart
{
    interface IUpdateable
    {
        #region Methods

        void BeginUpdate();
        void EndUpdate();

        #endregion
    }
}
