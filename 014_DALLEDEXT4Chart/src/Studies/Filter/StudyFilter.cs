/*
 * Combines filters with logical AND: a type is supported only if every filter accepts it, checked
 * in constructor order and stopping at the first rejection; with no filters, everything passes.
 */
using System;
using System.Collections.Generic;
namespace DALLEDEX.T4Chart.Studies.Filter {
    internal class StudyFilter : IStudyFilter {
        private List<IStudyFilter> mFilters = new List<IStudyFilter>();

        public StudyFilter(params IStudyFilter[] filters) {
            mFilters.AddRange(filters);
        }
        bool IStudyFilter.IsSupported(Type studytype) {
            foreach (IStudyFilter f in mFilters) {
                if (!f.IsSupported(studytype)) {
                    return false;
                }
            }
            return true;
        }
    }
}
