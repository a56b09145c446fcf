/*
 * Decides from its Type whether a study type is supported.
 */
namespace DALLEDEX.T4Chart.Studies.Filter
{
    using System;

    interface IStudyFilter
    {
        bool IsSupported(Type studytype);
    }
}
