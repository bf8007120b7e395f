/*
 * Binds Entity to the user-settings procedure and entity names. Entity.getEntity creates it when
 * EntityType is UserSettings, and the inherited methods then call these procedures.
 */
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.Data;
using System.Data.SqlClient;
using MIVERIX.Operational.Common;

namespace MIVERIX.SYVELIN.Entities.UserSettings
{
    public class UserSettings : Entity
    {
        public UserSettings(EntityParams ep)
            : base(ep) 
        {
            _entity = MIVERIX.SYVELIN.Entities.Common.enEntities.UserSettings;
            stp_getEntity = "stp_";
          
            stp_getEntityExt = "stp_getUserSettingsExt";

            stp_saveEntity = "stp_saveUserSettings";
            entityName = "UserSettings";
            simulated = false;
        }
    }
}
