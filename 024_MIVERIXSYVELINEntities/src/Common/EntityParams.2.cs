using System;
using System.Data;
using System.IO;

namespace MIVERIX.SYVELIN.Entities.Common
{
    public class EntityParams
    {
        public int SiteId;
        public int UserNameSpaceId;
        public enEntities MainEntity;
        public enEntityType SessionEntity;
        public enEntityLevel SessionLevel;
        public string SessionSubject;
        public Guid SessionKey;
        public Stream SampleDataSingleUrl;
        public Stream SampleDataMultiUrl;
        public Stream LegendMultiUrl;
        public Stream LegendSingleUrl;
        /// <summary>
        /// Holds the final result.
        /// </summary>
        public Stream EntityData;  // final result
        public IDataReader SiteGroup;
        public IDataReader ScheduledReportGroup;
        public int CustomizedMailBoxId;

        /// <summary>
        /// Database prefix prepended by getDBSpName.
        /// </summary>
        public string SP_DB;
        public string SpecialImplementation;
        // used for sending an email 
        public string SendMailUserId;
        public string SendMailSiteId;

        /// <summary>
        /// The other fields are left at their defaults, so stream and string members stay null
        /// until set.
        /// </summary>
        public EntityParams(Guid sessionKey, enEntityType sessionType, enEntities mainEntity, int siteId, int userNameSpaceId)
        {
            this.SessionKey = sessionKey;
            this.SessionEntity = sessionType;
            this.MainEntity = mainEntity;
            this.SiteId = siteId;
            this.UserNameSpaceId = userNameSpaceId;
        }
    }
}
