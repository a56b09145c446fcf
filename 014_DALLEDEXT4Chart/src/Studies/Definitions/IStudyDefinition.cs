/*
 * Metadata describing a study: ids, group, name, description, type, built-in flag and required
 * user role.
 */
namespace DALLEDEX.T4Chart.Studies.Definitions
{
    public interface IStudyDefinition
    {
        string StudyID { get; }
        int GroupID { get; }
        string GroupName { get; }
        string StudyName { get; }
        string StudyDescription { get; }
        StudyType StudyType { get; }
        
        bool BuiltIn { get; }
        UserRole UserRole { get; }
    }
}
