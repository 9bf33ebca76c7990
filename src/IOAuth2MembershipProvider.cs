/*
 * Declares a login call that reports success and may change the passed user id.
 */
using System;

namespace Cybevex.MembershipSecurity
{
    [Obsolete]
    public interface IOAuth2MembershipProvider
    {
        bool Login(ref int userId);
    }
}
