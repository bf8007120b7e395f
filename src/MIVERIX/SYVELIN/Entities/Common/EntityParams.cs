/*
 * Carries the per-request settings that Entity and its subclasses read: the session key sent with
 * the procedure calls, the template and fixed-data URLs for the legend methods, EntityType for the
 * Entity.getEntity factory and SP_DB for procedure-name qualification.
 */
using System;
using System.Data;
using System.IO;
using MIVERIX.Operational.Common;

namespace MIVERIX.SYVELIN.Entities.Common
{
    public class EntityParams
    {
        public Guid SessionKey;
        public string LegendMultiUrl;
        public string SampleDataMultiUrl;
        public string LegendSingleUrl;
        public string SampleDataSingleUrl;
        public string FixedDataUrl;

        public enEntities EntityType;
        public enTemplateType TemplateType;
        public enEntityLevel EntityLevel;
        public int EntityId;       
        public int WorkMode;
        /// <summary>
        /// Stays -1 unless a caller or the five-argument constructor sets it.
        /// </summary>
        public int SiteId = -1;
        public string FV;
        public string FN;
        public int UserNameSpaceId;
        public enEntities MainEntity;
        public enEntityType SessionEntity;
        public enEntityLevel SessionLevel;
        public string SessionSubject;
        public Stream EntityData;  // final result
        public IDataReader SiteGroup;
        public IDataReader ScheduledReportGroup;
        public int CustomizedMailBoxId;

        public string SP_DB;
        public string SpecialImplementation;
        // used for sending an email 
        public string SendMailUserId;
        public string SendMailSiteId;
        public EntityParams()
        {
        }

        /// <summary>
        /// Fills only the session-related fields; EntityType, the URLs and SP_DB stay null or at
        /// their defaults until set separately.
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
