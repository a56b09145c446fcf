using System;

using DALLEDEX.T4Grid.Drawing;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.StackedGrid
{
    /// <summary>
    /// The context for an address in the RowAddress space
    /// </summary>
    public struct RowAddress : IComparable<RowAddress>
    {

        /// <summary>
        /// The address for this context
        /// </summary>
        public int[] Address { get; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="address"></param>
        public RowAddress(int[] address)
        {
            Address = address;
        }

        /// <summary>
        /// An empty address. Ie, one that points to nothing, or represents nothing
        /// </summary>
        public static readonly RowAddress Empty = new RowAddress(new int[0]);

        /// <summary>
        /// Static constructor
        /// </summary>
        /// <param name="address"></param>
        /// <returns></returns>
        public static RowAddress Of(int[] address) => new RowAddress(address);

        /// <summary>
        /// True if this address does not point to any real address in the data hierarchy.</br>
        /// Ie,  if Length==0
        /// </summary>
        public bool IsEmpty => Length == 0;

        /// <summary>
        /// The length of the address, or its level in the hierarchy
        /// </summary>
        public int Length => Address.Length;
        /// <summary>
        /// Reference the parts of the ddress as an array
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public int this[int index] => Address[index];

        /// <summary>
        /// The level or hierarchy depth of the address. Ie, Length-1
        /// </summary>
        public int Level { get => Address.Length - 1; }

        /// <summary>
        /// The address of this addresses parent. 
        /// </summary>
        public RowAddress ParentAddress => GetLevelAddress(Address.Length - 1 - 1);


        /// <summary>
        /// Reduce the address space to the given level
        /// </summary>
        /// <param name="level"></param>
        /// <returns></returns>
        public RowAddress GetLevelAddress(int level)
        {
            // An empty address returns itself for any level, so the parent of an empty address is
            // also empty.
            if (Address.Length == 0) return this;
            // Keeps the first level+1 parts; for example [2, 5, 7] at level 1 gives [2, 5]. A
            // level at or above Length throws.
            var array = new int[level + 1];
            for (int i = 0; i < array.Length; i++)
            {
                array[i] = Address[i];
            }
            return new RowAddress(array);
        }

        /// <summary>
        /// To string. Overload for diagnostic utility.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            var list = new System.Collections.Generic.List<string>();
            for (int ix = 0; ix < Address.Length; ix++)
            {
                list.Add(Address[ix].ToString());
            }
            return $"[{string.Join(", ", list)}]";
        }

        /// <summary>
        /// This method overload giving us the ability to use Addresses as keys if that proves useful.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool Equals(object obj)
        {
            // Also equal to a bare int array with the same parts, so addresses can be compared
            // against raw arrays.
            int[] otherAddr;
            if (obj is RowAddress)
            {
                otherAddr = ((RowAddress)obj).Address;
            }
            else if (obj is Int32[])
            {
                otherAddr = (Int32[])obj;
            }
            else
            {
                return false;
            }
            if (otherAddr.Length != Address.Length)
            {
                return false;
            }
            for (int ix = 0; ix < Address.Length; ix++)
            {
                if (Address[ix] != otherAddr[ix]) return false;
            }
            return true;
        }


        /// <summary>
        /// This method overload giving us the ability to use Addresses as keys if that proves useful.
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode()
        {
            // Each part is offset by 1024 and shifted by a rotating amount, 11 then 1 then 12, so
            // the same numbers in different positions hash differently.
            int hash = 0;
            int shift = 0;
            for (int i = 0; i < Address.Length; i++)
            {
                shift = (shift + 11) % 21;
                hash ^= ((Address[i] + 1024) << shift);
            }
            return hash;
        }

        /// <summary>
        /// Compare this address to another. 
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public int CompareTo(RowAddress other)
        {
            // Compares part by part; when one address is a prefix of the other, the shorter one
            // sorts first, so a parent precedes its children.
            int min = Math.Min(Address.Length, other.Length);
            for (int i = 0; i < min; i++)
            {
                int d = Address[i].CompareTo(other.Address[i]);
                if (d != 0) return d;
            }
            return Address.Length.CompareTo(other.Address.Length);
        }

    }
}
