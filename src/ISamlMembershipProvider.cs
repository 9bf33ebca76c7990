/*
 * Declares one string token property that callers can both read and set.
 */
using System;

namespace Cybevex.MembershipSecurity
{
    [Obsolete]
    public interface ISamlMembershipProvider
    {
        string Token { get; set; }
    }
}
