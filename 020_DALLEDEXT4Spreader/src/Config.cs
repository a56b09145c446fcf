/*
 * Declares two attributes, each holding one value set by its constructor and only readable
 * afterwards: a ConfigUserLevel for UserLevelAttribute and a role string for UserRoleAttribute.
 */
using System;
using System.Xml.Serialization;

namespace DALLEDEX.T4Spreader
{
    class UserLevelAttribute : Attribute
    {
        public ConfigUserLevel UserLevel { get; private set; } // readonly
        public UserLevelAttribute(ConfigUserLevel lvl)
        {
            UserLevel = lvl;
        }
    }
    class UserRoleAttribute : Attribute
    {
        public String UserRole { get; private set; }
        public UserRoleAttribute(String psRole)
        {
            UserRole = psRole;
        }
    }
}
