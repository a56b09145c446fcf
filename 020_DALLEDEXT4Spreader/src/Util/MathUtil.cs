using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader
{
    static class MathUtil
    {
        /// <summary>
        /// Greatest common divisor using Euclid's algorithm shows up in a variety of math's operations, For instance
        /// we can use this to normalize a set of integers to their base form i.e 2,4,6,8 => 1,2,3,4 to minimize price oscillation over a basis
        /// </summary>
        public static int GCD(int a, int b)
        {
            // Negative inputs can give a negative result, because % keeps the sign of the
            // dividend. GCD(0, 0) is 0.
            while (b != 0)
            {
                int t = b;
                b = a % b;
                a = t;
            }
            return a;
        }

        public static int GCD(params int[] vals)
        {
            // Throws when no values are passed. Starting at index 0 computes GCD(v0, v0) = v0
            // first, which is harmless, so for example (4, 6, 8) gives 2.
            int result = vals[0];

            for (int i = 0; i < vals.Length; i++)
            {
                result = GCD(result, vals[i]);
            }

            return result;
        }
    }
}
