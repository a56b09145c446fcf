/*
 * Decides for each study type whether it is offered under the current beta setting, using the
 * type's BetaAttribute, inherited ones included.
 */
using System;
using DALLEDEX.T4Chart.Configuration;
namespace DALLEDEX.T4Chart.Studies.Filter {
    internal class BetaStudyFilter : IStudyFilter {
        public BetaStudyFilter() {

        }
        bool IStudyFilter.IsSupported(Type studytype) {
            object[] attrarray = studytype.GetCustomAttributes(typeof(BetaAttribute), true);
            // Only exactly one attribute is considered; a type with none, or with several, is
            // always supported.
            if (attrarray.Length == 1) {
                BetaAttribute ba = (attrarray[0] as BetaAttribute);
                if (ChartSettings.IsBeta) {
                    // Exclude if being flagged on the Beta
                    if (ba.IncludeFilter == BetaAttribute.Filter.Excldue) {
                        return false;
                    }
                } else {
                    // Exclude is being flagged on any other than Beta
                    if (ba.IncludeFilter == BetaAttribute.Filter.Include) {
                        return false;
                    }
                }
            }
            return true;
        }
    }
}
