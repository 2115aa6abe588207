/*
 * Starts file conversions while two system identities are temporarily granted to the caller. A
 * conversion manager is created over an IOM connection, its default vault may be replaced from
 * configuration, and each requested file id is passed to it with the request document. The finally
 * block revokes only the identities this call actually activated, even when processing throws.
 */
using System;
using System.Configuration;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Xml;
using Aras.ConversionFramework.Management;
using Aras.IOM;
using Aras.Server.Configuration;
using Aras.Server.Security;

namespace Aras.Server.Core
{
    internal class CreateConversionTask : CCProxy, IInternalMethod
    {
        internal CreateConversionTask(CallContext callContext) : base(callContext)
        {
        }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var IOMConn = new IOMConnection(this.CCO);
            var inBody = this.CCO.XML.GetNotNullRequestItem(inDom);
            var id = XML.GetNodeElement(inBody, "id");
            var idList = inBody.GetAttribute("idlist");
            var conversionIdentity = Identity.GetById(SysIdentities.Conversion_Manager);
            // The returned flag records whether this call activated the identity, so an identity
            // held beforehand is not revoked at the end.
            var conversionActivated = Aras.Server.Security.Permissions.GrantIdentity(conversionIdentity);
            var fileAdministratorIdentity = Identity.GetById(SysIdentities.File_Administrators);
            var fileAdministratorActivated = Aras.Server.Security.Permissions.GrantIdentity(fileAdministratorIdentity);

            try
            {
                var conversionManager = new InnovatorConversionManager(IOMConn);

                this.RedefineDefaultVaultIdForObject(conversionManager);

                // For idlist 'a,b' the attribute is removed and id is set to 'a', then to 'b', so
                // each ProcessRequest call sees a request naming just its own target.
                if (!string.IsNullOrEmpty(idList)) // conversion of multiple files
                { 
                    var splittedIdList = idList.Split(Convert.ToChar(",", System.Globalization.CultureInfo.InvariantCulture));
                    inBody.RemoveAttribute("idlist");
                    foreach (var targetId in splittedIdList)
                    {
                        inBody.SetAttribute("id", targetId);
                        conversionManager.ProcessRequest(targetId, inDom);
                    }
                } 
                else //conversion of single file
                {
                    conversionManager.ProcessRequest(id, inDom);
                }
            }
            finally 
            {
                if(conversionActivated) Aras.Server.Security.Permissions.RevokeIdentity(conversionIdentity);
                if(fileAdministratorActivated) Aras.Server.Security.Permissions.RevokeIdentity(fileAdministratorIdentity);
            }
        }

        /// <summary>
        /// Uses reflection on the manager's non-public defaultVaultID field; if the field is
        /// absent, nothing changes. If the current value matches no row in VAULT, it is replaced by
        /// the default vault configured for this database name.
        /// </summary>
        private void RedefineDefaultVaultIdForObject(InnovatorConversionManager conversionManager)
        {
            var section = (InnovatorConfigurationSection) ConfigurationManager.GetSection("Innovator");
            if (section != null)
            {
                var vaults = section.DefaultVaults;
                // SingleOrDefault throws if more than one default vault entry names the same
                // database.
                var defaultVault = vaults.Where(cycle => cycle.DB == this.CCO.DB.DatabaseName).SingleOrDefault();
                if (defaultVault != null && !string.IsNullOrEmpty(defaultVault.Id))
                {
                    var field = conversionManager.GetType().GetField("defaultVaultID",
                        BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.GetField | BindingFlags.SetField |
                        BindingFlags.Public);

                    if (field == null)
                    {
                        return;
                    }

                    var dbParams = new InnovatorDBCommandParameterCollection();
                    dbParams.Add("id", InnovatorDataType.string_, field.GetValue(conversionManager));

                    var rs = CCO.DB.InnDatabase.ExecuteSelectCommand("SELECT id FROM [VAULT] WHERE id = @id", dbParams);
                    // The configured vault is applied only when the existing id finds no vault
                    // row.
                    if (!rs.HasRows)
                    {
                        field.SetValue(conversionManager, defaultVault.Id);
                    }
                }
            }
        }
    }
}
