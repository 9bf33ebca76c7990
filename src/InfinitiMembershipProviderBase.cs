/*
 * An abstract MembershipProvider base that adds two registration helpers. Each helper forwards its
 * arguments to a static controller call, one for connector settings types and one for their
 * element types.
 */
using System;
using System.Configuration.Provider;
using System.Web.Security;
using Cybevex.Controller;

namespace Cybevex.MembershipSecurity
{
    [Obsolete]
    public abstract class InfinitiMembershipProviderBase : MembershipProvider
    {
        public void RegisterConnectorSettingsType(Guid id, string description)
        {
            // The controller's third argument is always passed as null by this helper.
            ConnectorSettingsTypeController.RegisterConnectorSettingsType(id, description, null);
        }
        public void RegisterConnectorSettingsElementType(Guid connectorSettingsElementTypeId, Guid connectorSettingsTypeId, string description, bool obfuscateDisplay, int sortOrder, string elementValue)
        {
            // The last argument is fixed to false, so callers cannot set it through this helper.
            ConnectorSettingsElementTypeController.RegisterConnectorSettingsElementType(connectorSettingsElementTypeId, connectorSettingsTypeId, description, obfuscateDisplay, sortOrder, elementValue, false);
        }
    }
}
