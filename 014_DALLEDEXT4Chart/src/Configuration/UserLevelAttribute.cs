/*
 * Attribute tagging a member with the ConfigUserLevel passed to its constructor.
 */
using System;

namespace DALLEDEX.T4Chart
{
    internal class UserLevelAttribute : Attribute
    {
        public UserLevelAttribute(ConfigUserLevel lvl)
        {
            UserLevel = lvl;
        }

        public ConfigUserLevel UserLevel { get; private set; }
    }
}
