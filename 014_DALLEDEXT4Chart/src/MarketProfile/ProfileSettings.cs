namespace DALLEDEX.T4Chart.MarketProfile
{
    /// <summary>
    /// What one profile covers: its sessions (one trade date's, or several merged), and whether
    /// its letter periods are shown split into columns.
    /// </summary>
    internal class ProfileSettings
    {
        public ProfileSettings(ProfileSession[] sessions, bool isSplit)
        {
            ProfileSessions = sessions ?? new ProfileSession[0];
            IsSplit = isSplit;
        }

        public ProfileSettings(ProfileSession session, bool isSplit) : this(new[] { session }, isSplit)
        {
        }

        public ProfileSession[] ProfileSessions { get; }

        public bool IsSplit { get; set; }
    }
}
