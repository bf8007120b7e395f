/*
 * Sets up the Profile entity and adds importFromAD. That method parses incoming XML, reads a
 * numeric Status from the root, and copies a non-empty LoginPassword into Password on the root's
 * first child element. It then hands the status and that element to the base save.
 */
using System;
using System.IO;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.Operational.Common;
using MIVERIX.Data;

namespace MIVERIX.SYVELIN.Entities.Profile
{
    public class Profile : Entity
    {
        public Profile(EntityParams ep)
            : base(ep)
        {
            CommonConstructure();
        }

        public Profile(Guid sessionKey)
            : base(sessionKey)
        {
            CommonConstructure();
        }

        private void CommonConstructure()
        {
            _entity = enEntities.Profile;
            stp_getEntity = "stp_getProfiles";
            stp_getEntityExt = "stp_getProfileExt";
            stp_saveEntity = "stp_saveProfile";
            stp_IsUnique = "stp_SiteHeiarchyEntityUnique";
            entityName = "Profile";
            uniqueEntityName = "Profiles";
            simulated = false;
        }

        public object importFromAD(Stream in_Stream)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(in_Stream);

            // If Status is missing, GetAttribute returns an empty string and Convert.ToInt32
            // throws FormatException.
            int status = Convert.ToInt32(doc.DocumentElement.GetAttribute("Status"));

            XmlElement element = (XmlElement)doc.DocumentElement.FirstChild;

            // Password is overwritten only when LoginPassword has a value, so an existing Password
            // is kept otherwise.
            if (element.GetAttribute("LoginPassword") != string.Empty)
            {
                element.SetAttribute("Password", element.GetAttribute("LoginPassword"));
            }

            base.save(status, element);
            // Always returns null, whatever base.save produced.
            return null;
        }
    }
}
