/*
 * Declares a single method that returns a user name as a string.
 */
using System;

namespace Cybevex.MembershipSecurity
{
    [Obsolete]
    public interface IWinMembershipProvider
    {
        string GetUserName();
    }
}
