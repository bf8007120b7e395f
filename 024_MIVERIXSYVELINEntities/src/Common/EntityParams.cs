using System;
using MIVERIX.Operational.Common;

namespace MIVERIX.SYVELIN.Entities.Common
{
    public class EntityParams
    {
        /// <summary>
        /// Each entity copies this key into every stored procedure call.
        /// </summary>
        public Guid SessionKey;
        /// <summary>
        /// The four URL fields are passed straight to XmlDocument.Load, so each can be a file path
        /// or a URL.
        /// </summary>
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
        /// -1 is the default when no site is set.
        /// </summary>
        public int SiteId = -1;
        public string FV;
        public string FN;
        public EntityParams()
        {
        }
    }
}
