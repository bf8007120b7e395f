/*
 * Sets up the DataSource entity with the stored procedures that list, fetch one, save and check
 * uniqueness, and marks it as not simulated so reads go to the database.
 */
using MIVERIX.SYVELIN.DAL;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.Data;
using System;
using System.Data.SqlTypes;
using System.Data.SqlClient;

namespace MIVERIX.SYVELIN.Entities.DataSource
{
    public class DataSource : Entity
    {
        public DataSource(EntityParams ep)
            : base(ep)
        {
            CommonConstructure();
        }

        public DataSource(Guid sessionKey)
            : base(sessionKey)
        {
            CommonConstructure();
        }

        /// <summary>
        /// Both constructors call this, so the entity is set up the same way from EntityParams or
        /// from a bare session key.
        /// </summary>
        private void CommonConstructure()
        {
            _entity = enEntities.DataSource;
            stp_getEntity = "stp_getDataSources";
            stp_getEntityExt = "stp_getDataSourceExt";
            stp_saveEntity = "stp_saveDataSource";
            stp_IsUnique = "stp_DataSourceEntityUnique";
            entityName = "DataSource";
            uniqueEntityName = "DataSources";
            simulated = false;
        }
    }
}
