/*
 * Holds an ordered set of SessionTimeRange values, with a text form that joins each session's
 * encoding with '+'. It can be built from one session, an array or an encoded string. The array
 * constructor traces overlapping pairs and sorts by CompareTo when given more than one session.
 * The shared Empty instance holds a single empty session, which is what IsEmpty looks for.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace DALLEDEX.T4Chart
{
	public sealed class MultiSession : IEnumerable<SessionTimeRange>
	{
		/// <summary>
		/// Built by the static constructor through the private constructor.
		/// </summary>
		public readonly static MultiSession Empty;

		SessionTimeRange[] mSessions;

		static MultiSession()
		{
			Empty = new MultiSession();
		}

		MultiSession()
		{
			mSessions = new SessionTimeRange[] { SessionTimeRange.Empty };
		}
		public MultiSession(SessionTimeRange session)
			: this(new SessionTimeRange[] { session })
		{
		}
		public MultiSession(SessionTimeRange[] sessions)
		{
			// Overlap is only reported through tracing, not rejected; break leaves just the inner
			// loop, so each i reports at most once.
			if(sessions.Length > 1) {
				for(int i = 0; i < sessions.Length - 1; i++) {
					for(int j = i + 1; j < sessions.Length; j++) {
						if(sessions[i].Intersects(sessions[j])) {
							Tracing.ErrorTrace("MultiSession(), Overlapping sessions passed to constructor.");
							break;
						}
					}
				}

				List<SessionTimeRange> ses = new List<SessionTimeRange>(sessions);
				// Sorting a list copy leaves the caller's array in its order. With one session or
				// none, the array is stored as passed, without a copy.
				ses.Sort(delegate(SessionTimeRange s1, SessionTimeRange s2) { return s1.CompareTo(s2); });

				mSessions = ses.ToArray();
			} else {
				mSessions = sessions;
			}
		}
		/// <summary>
		/// Inverse of Encoded: splits on '+' and parses each piece; it neither sorts nor checks for
		/// overlap.
		/// </summary>
		public MultiSession(string enc)
		{
			string[] parts = enc.Split('+');
			List<SessionTimeRange> ses = new List<SessionTimeRange>();
			foreach(string s in parts) {
				ses.Add(new SessionTimeRange(s));
			}
			mSessions = ses.ToArray();
		}

		public bool IsEmpty
		{
			get
			{ 
				return mSessions.Length == 1 && mSessions[0].IsEmpty; 
			}
		}

		public int Count
		{
			get
			{
				return mSessions.Length;
			}
		}

		public SessionTimeRange this[int index]
		{
			get { return mSessions[index]; }
		}

		public string Encoded()
		{
			List<string> encs = new List<string>();
			foreach(SessionTimeRange rng in mSessions) {
				encs.Add(rng.Encoded());
			}
			return string.Join("+", encs.ToArray());
		}

		#region IEnumerable<SessionTimeRange> Members

		public IEnumerator<SessionTimeRange> GetEnumerator()
		{
			foreach(SessionTimeRange session in mSessions) {
				yield return session;
			}
		}

		#endregion

		#region IEnumerable Members

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		#endregion

		/// <summary>
		/// True only for a single session that covers everything.
		/// </summary>
		public bool IsAllInclusive
		{
			get
			{
				return mSessions.Length == 1 && mSessions[0].IsAllInclusive;
			}
		}

		public bool Contains(DateTime time)
		{
			foreach(SessionTimeRange session in mSessions) {
				if(session.Contains(time))
					return true;
			}

			return false;
		}

		/// <summary>
		/// Matches sessions with ==, not by time overlap.
		/// </summary>
		public bool Contains(SessionTimeRange session)
		{
			foreach(SessionTimeRange s in mSessions) {
				if(s == session)
					return true;
			}

			return false;
		}

		public override string ToString()
		{
			List<string> strs = new List<string>();
			foreach(SessionTimeRange session in mSessions) {
				strs.Add(session.ToString("{0:h:mmtt} - {1:h:mmtt}"));
			}
			return string.Join(", ", strs.ToArray());
		}
	}
}
