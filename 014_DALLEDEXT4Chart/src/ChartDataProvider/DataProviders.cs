/*
 * Wraps a study or a user-drawn tool as an IChartDataProvider, so either can be offered as a chart
 * data source. Each constructor rejects an object that does not also implement
 * DataProvider.IDataProvider, and DefaultAlias and DataDefinition then read through that
 * interface. The descriptions differ: a bar study builds one from its market, interval, bar type
 * and session, other studies give their name, and tools give their own description.
 */
using System;
using System.Text;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.UserObjects;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.ChartDataProvider
{
    /// <summary>An <see cref="IChartDataProvider"/> implementation for various data providers.</summary>
    public class StudyChartDataProvider : IChartDataProvider
    {
        /// <summary>
        /// Set only in the constructor, after the provider check.
        /// </summary>
        private IStudy Study
        {
            get;
        }

        private DataProvider.IDataProvider DataProvider => Study as DataProvider.IDataProvider;

        internal StudyChartDataProvider(IStudy study)
        {
            // Checking here means the DataProvider cast never yields null, since Study is set only
            // in this constructor.
            if (!(study is DataProvider.IDataProvider))
                throw new ArgumentException("Study must implement the IDataProvider interface.", "tool");

            Study = study;
        }

        // description
        public string Description
        {
            get
            {
                // Builds "contract (interval + bar type description[, session])". The interval and
                // bar-type text are appended with no separator, and the session is added only when
                // it is not empty.
                if (Study is BarStudy barStudy)
                {
                    var description = new StringBuilder();
                    description.Append(barStudy.Market.ContractDescription);
                    description.Append(" (");
                    description.Append(barStudy.BarInterval);
                    description.Append(ConfigUtil.GetEnumValueDescription(barStudy.BarType));
                    if (!barStudy.Args.Session.IsEmpty)
                    {
                        description.Append(", ");
                        description.Append(barStudy.Args.Session);
                    }
                    description.Append(")");

                    return description.ToString();
                }
                else
                    return Study.StudyName;
            }
        }

        // name
        public string DefaultAlias => DataProvider.DataDefinition.Name;

        public DataDefinition DataDefinition => DataProvider.DataDefinition;
    }

    /// <summary>An <see cref="IChartDataProvider"/> implementation for various data providers.</summary>
    public class ToolChartDataProvider : IChartDataProvider
    {
        private UserObject Tool
        {
            get;
        }

        private DataProvider.IDataProvider DataProvider => Tool as DataProvider.IDataProvider;

        internal ToolChartDataProvider(UserObject tool)
        {
            // The same check for tools, so DataProvider on this class is never null either.
            if (!(tool is DataProvider.IDataProvider))
                throw new ArgumentException("UserObject must implement the IDataProvider interface.", "tool");

            Tool = tool;
        }

        // description
        public string Description => Tool.Description;

        // name
        public string DefaultAlias => DataProvider.DataDefinition.Name;

        public DataDefinition DataDefinition => DataProvider.DataDefinition;
    }
}
