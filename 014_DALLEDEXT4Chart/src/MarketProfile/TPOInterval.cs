using System;
using System.Collections.Generic;
using DALLEDEX.T4Chart.MarketProfile.Collections;

namespace DALLEDEX.T4Chart.MarketProfile
{
   /// <summary>
   /// Maps times to fixed-length intervals of Period minutes across an ordered list of profile
   /// sessions. Period must be nonzero, or the divisions fail or give infinity.
   /// </summary>
   internal class TPOInterval
   {
      public readonly Int32 Period;
   
      public TPOInterval(Int32 period)
      {
         Period = period;
      }

      /// <summary>
      /// True only when both the trade date and the time-of-day match one session.
      /// </summary>
      public static Boolean IsInProfileSession(IEnumerable<ProfileSession> psessions, DateTime tradedate, DateTime time)
      {
         foreach (ProfileSession ps in psessions)
         {
            if (tradedate == ps.TradeDate && ps.Session.Contains(time))
            {
               return true;
            }
         }
         return false;
      }

      /// <summary>
      /// <para>Returns the number of intervals.</para>
      /// </summary>
      public static Int32 GetNumSessionIntervals(TPOInterval intvl, IEnumerable<ProfileSession> psessions)
      {
         TimeSpan timespan = new TimeSpan(0);

         foreach (ProfileSession ps in psessions)
         {
            // An all-inclusive or empty session counts as a full 24 hours, and so does a total of
            // zero. Example: with a 30-minute period, one 6.5-hour session gives ceil(390/30) = 13
            // intervals.
            if(ps.Session.IsAllInclusive || ps.Session.IsEmpty)
            {
               timespan += new TimeSpan(24,0,0);
            }
            else
            {
               timespan += ps.Session.TimeSpan;
            }
         }

         if(timespan.TotalMinutes == 0)
         {
            timespan = new TimeSpan(24,0,0);
         }
         return (Int32)Math.Ceiling(timespan.TotalMinutes / intvl.Period);
      }

      /// <summary>
      /// <para>Gets the time of the interval in the session</para>
      /// </summary>
      public static DateTime GetIntervalTime(TPOInterval intvl, IEnumerable<ProfileSession> psessions, DateTime time)
      {
         // First, figure out which session the time is part of
         SessionTimeRange session = null;
         // The first session containing the time wins; trade date is not checked here.
         foreach (ProfileSession ps in psessions)
         {
            if (ps.Session.Contains(time))
            {
               session = ps.Session;
               break;
            }
         }

         if (session == null)
         {
            // We didn't find a session that contains our time
            return time;
         }

         // Now find the start of the session
         DateTime sessionstart = session.StartTime.ToDateTime(time);
         TimeSpan timespan     = new TimeSpan(0, intvl.Period, 0);

         // Find establish the beginning of the interval this time is part of
         DateTime intstart = new DateTime(sessionstart.Ticks + (Int64) (Math.Floor(((Double)time.Ticks - sessionstart.Ticks) / timespan.Ticks) * timespan.Ticks));

         return intstart;
      }

      /// <summary>
      /// Index of the interval across all sessions in list order, or -1 when no session for that
      /// trade date contains the interval start. Sessions before the match each add
      /// ceil(minutes/period) to the index.
      /// </summary>
      public static Int32 GetIntervalIndex(TPOInterval intvl, IEnumerable<ProfileSession> psessions, DateTime tradedate, DateTime time)
      {
         DateTime intvltime =  GetIntervalTime(intvl, psessions, time);
         
         SessionTimeRange session = null;

         // Get the previous intervals
         Int32 prevsIntervals = 0;

         foreach (ProfileSession ps in psessions)
         {
            if (tradedate == ps.TradeDate && ps.Session.Contains(intvltime))
            {
               session = ps.Session;
               break;
            }
            else
            {
               // Unlike GetNumSessionIntervals, an empty or all-inclusive session adds its own
               // TimeSpan here, not 24 hours.
               Int32 numints = (Int32) Math.Ceiling(ps.Session.TimeSpan.TotalMinutes / intvl.Period);
               prevsIntervals += numints;
            }
         }

         if (session == null)
         {
            // Not a session interval, return -1
            return -1;
         }

         // Get the session interval
         DateTime sessionstart = session.StartTime.ToDateTime(time);
         TimeSpan timespan     = new TimeSpan(0, intvl.Period, 0);

         // Handle case where time and session are in different dates
         if (intvltime < sessionstart)
         {
            // Must be previous day
            sessionstart = sessionstart.AddDays(-1);
         }

         TimeSpan diff = intvltime.Subtract(sessionstart);

         return (Int32) (diff.Ticks / timespan.Ticks) + prevsIntervals;
      }
   }
}
