/*
 * Immutable event data for study recomputes: the constructor captures a StudyStatus and an integer
 * progress value, which two read-only properties return unchanged.
 */
using System;
using System.Windows.Forms;

namespace DALLEDEX.T4Chart.Studies
{
    // Used to communicate progress for asynchronous study computes.
    internal class StudyRecomputeProgressEventArgs : EventArgs
    {
		private readonly StudyStatus mStatus;
        private readonly int mRecomputeProgress;

        public StudyRecomputeProgressEventArgs(StudyStatus status, int progress) {
            mStatus = status;
            mRecomputeProgress = progress;
        }
		
		public StudyStatus Status
		{
			get {
				return mStatus;
			}
		}

        public int Progress
        {
            get {
                return mRecomputeProgress;
            }
        }
    }
}
