/*
 * Holds an immutable change amount tagged as a percent, a whole number of points, or none, and
 * gives it value equality and display text. Equals, the hash and the == and != operators all
 * compare the stored type and amount. ToString formats a percent with two decimals and points with
 * no decimals, using the singular only for exactly one point.
 */
using System;
using System.ComponentModel;

namespace DALLEDEX.T4Chart.Types
{
    class Delta
    {
        public enum DeltaType
        {
            [Description(".None")]
            None = 0,
            Percent,
            Points
        }

        /// <summary>
        /// Shared zero-amount instance of type None that prints as "&lt;empty&gt;"; any other None
        /// delta with a zero amount is equal to it.
        /// </summary>
        public static readonly Delta Empty;

        static Delta()
        {
            Empty = new Delta(0, DeltaType.None);
        }

        public DeltaType Type { get; private set; }

        public decimal Amount { get; private set; }

        public Delta(decimal amount, DeltaType type)
        {
            Type = type;
            // Points are stored as whole numbers: Math.Truncate drops the fraction toward zero, so
            // 2.9 becomes 2 and -2.9 becomes -2.
            if (type == DeltaType.Points)
            {
                Amount = Math.Truncate(amount);
            }
            else
            {
                Amount = amount;
            }
        }

        public override bool Equals(object obj)
        {
            Delta delta = obj as Delta;
            if (delta == null)
                return false;

            return Type == delta.Type && Amount == delta.Amount;
        }

        public override int GetHashCode()
        {
            return Amount.GetHashCode() ^ Type.GetHashCode();
        }

        public override string ToString()
        {
            if (Type == DeltaType.Percent)
            {
                return string.Format("{0:N2}%", Amount);
            }
            else if (Type == DeltaType.Points)
            {
                if (Amount == 1)
                    return string.Format("{0:N0} point", Amount);
                else
                    return string.Format("{0:N0} points", Amount);
            }
            else
            {
                return "<empty>";
            }
        }

        public static bool operator ==(Delta a, Delta b)
        {
            // Casting to object makes these reference and null checks skip this operator, which
            // avoids recursion; Equals then runs only when both sides are non-null.
            if ((object)a == (object)b || ((object)a == null && (object)b == null))
                return true;

            if ((object)a == null || (object)b == null)
                return false;

            return a.Equals(b);
        }

        public static bool operator !=(Delta a, Delta b)
        {
            if ((object)a == (object)b || ((object)a == null && (object)b == null))
                return false;

            if ((object)a == null || (object)b == null)
                return true;

            return !a.Equals(b);
        }
    }
}
