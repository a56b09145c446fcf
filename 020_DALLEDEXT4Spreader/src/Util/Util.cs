/*
 * Provides a random integer in an inclusive range drawn from the cryptographic generator, and
 * base-36 text for unsigned 64-bit numbers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Linq;
using System.Security.Cryptography;


namespace DALLEDEX.T4Spreader
{
    static partial class Util
    {
        /// <summary>
        /// Getting a secure random number example.
        /// </summary>
        /// <param name="min">Including this number.</param>
        /// <param name="max">Including this number.</param>
        public static int GetRandomInt(int min, int max)
        {
            RNGCryptoServiceProvider rngCsp = new RNGCryptoServiceProvider();
            byte[] data = new byte[4];
            rngCsp.GetBytes(data);
            int value = Math.Abs(BitConverter.ToInt32(data, 0)); ;
            // Example: min 1 and max 6 give a span of 6, so value % 6 lies in 0..5 and the result
            // in 1..6, both ends included.
            return min + value % (max - min + 1);
        }

        private static readonly char[] chars36 = new char[] 
        { 
            '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 
            'A', 'B', 'C', 'D', 'E', 'F', 'G', 'H', 'I', 'J', 
            'K', 'L', 'M', 'N', 'O', 'P', 'Q', 'R', 'S', 'T', 
            'U', 'V', 'W', 'X', 'Y', 'Z' 
        };

        public static string ToBase36(UInt64 input)
        {
            var stack = new Stack<char>();
            while (input != 0)
            {
                // Digits come out least significant first and the stack yields them in reverse, so
                // 100 gives 28 ('S') then 2, written as "2S".
                stack.Push(chars36[input % 36]);
                input /= 36;
            }
            return new string(stack.ToArray());
        }
    }
}
