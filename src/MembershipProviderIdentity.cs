/*
 * Adapts the configured ASP.NET membership provider to the identity extension, reading credential
 * checks and the reset flag through the static Membership class.
 */
using System.Threading.Tasks;
using System.Web.Security;
using Cybevex.Extension.IdentityExtension;

namespace Cybevex.MembershipSecurity
{
    public class MembershipProviderIdentity : FormsIdentityExtension
    {
        public override Task<bool> ValidateUserAsync(string username, string password)
        {
            // Validation runs synchronously, and Task.FromResult only wraps the finished result.
            return Task.FromResult(Membership.ValidateUser(username, password));
        }

        public override bool EnablePasswordReset
        {
            get { return Membership.EnablePasswordReset; }
        }
    }
}
