using System.Threading.Tasks;

namespace Cybevex.Extension.IdentityExtension
{
    /// <summary>
    /// The platform's sign-in calls an identity extension to check a user and to ask whether
    /// passwords can be reset.
    /// </summary>
    public abstract class FormsIdentityExtension
    {
        public abstract Task<bool> ValidateUserAsync(string username, string password);

        public abstract bool EnablePasswordReset { get; }
    }
}
