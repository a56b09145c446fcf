using System;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    // Type used to describe a MarketMux Value for the dropdown.
    // We use a seperate type to handle the clean display of a string 
    // to the user and allow it to be internationalized.
    /// </summary>
    public class MarketMuxValue
    {
        private readonly string mMarketID;
        private readonly string mDescription;

        internal MarketMuxValue(string marketid, string description)
        {
            // Both fields are readonly and set only here, so the identifier used by Equals and
            // GetHashCode cannot change while the entry sits in a dictionary or list.
            mMarketID = marketid;
            mDescription = description;
        }

        public string MarketID
        {
            get { return mMarketID; }
        }

        public string Description
        {
            get { return mDescription; }
        }

        public override bool Equals(object obj)
        {
            MarketMuxValue value = obj as MarketMuxValue;
            if (value != null)
            {
                return mMarketID == value.MarketID;
            }

            return false;
        }

        public override int GetHashCode()
        {
            // Hashes the identifier alone to match Equals; a null identifier throws here.
            return mMarketID.GetHashCode();
        }

        public override string ToString()
        {
            // The chooser shows this text, so entries display their description rather than the
            // type name.
            return mDescription;
        }
    }
}
