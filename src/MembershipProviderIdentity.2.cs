using Cybevex.Extension.IdentityExtension;
using System.Threading.Tasks;
using System.Web.Security;

namespace Cybevex.MembershipSecurity
{
    public class MembershipProviderIdentity : FormsIdentityExtension
    {
        public override bool EnablePasswordReset
        {
            get
            {
                // Reads the default membership provider configured for the web application.
                return Membership.EnablePasswordReset;
            }
        }

        public override Task<bool> ValidateUserAsync(string username, string password)
        {
            // Membership.ValidateUser runs synchronously; the completed task only satisfies the
            // async signature, so callers block for the full check.
            return Task.FromResult(Membership.ValidateUser(username, password));
        }
    }
}
