/*
 * Placement of a study: None, Overlay, Underlay or Separate.
 */
namespace DALLEDEX.T4Chart
{
    public enum StudyPosition
    {
        None,
        Overlay,
        Underlay,
        Separate
    }
}
