using System;

namespace Cybevex.MembershipSecurity
{
    [Obsolete]
    public interface IDirectorySync
    {
        /// <summary>
        /// Synchronise a business unit
        /// </summary>
        void Start(Guid businessUnitGuid);

        /// <summary>
        /// Synchronise a particular user in a business unit
        /// </summary>
        void SingleStart(Guid businessUnitGuid, string userName);

        /// <summary>
        /// Lets callers check whether a sync is already running before calling Start or
        /// SingleStart.
        /// </summary>
        bool InProgress { get; }
    }
}
