/*
 * Binds Entity to the user procedures and names, and adds user-specific saving and user-name
 * checks. save and importFromAD both read the Status attribute from the request root and take the
 * root's first child as the user element. They copy LoginPassword into Password when present and
 * send the element through the base save(int, XmlNode), returning null rather than any procedure
 * result. getProfiles builds a Profile entity for the same session and returns its listing root.
 */
using System;
using System.IO;
using System.Xml;
using MIVERIX.SYVELIN.Entities.Common;
using System.Data;
using System.Data.SqlClient;
using MIVERIX.Data;


namespace MIVERIX.SYVELIN.Entities.User
{
    public class Users : Entity
    {
        /// <summary>
        /// Both constructors set the same names; Entity.getEntity uses the EntityParams one for
        /// enEntities.User.
        /// </summary>
        public Users(EntityParams ep)
            : base(ep)
        {
            _entity = enEntities.User;
            stp_getEntity = "stp_getUsers";
            stp_getEntityExt = "stp_getUserExt";
            stp_saveEntity = "stp_saveUser"; 
            
            entityName = "User";
            uniqueEntityName = "Users";
            simulated = false;
        }
        public Users(Guid sessionKey)
            : base(sessionKey)
        {
            _entity = enEntities.User;
            stp_getEntity = "stp_getUsers";
            stp_getEntityExt = "stp_getUserExt";
            stp_saveEntity = "stp_saveUser";
           
            entityName = "User";
            uniqueEntityName = "Users";
            simulated = false;
         }
       
        public XmlElement getProfiles()
        {
            XmlDocument docProfile= new XmlDocument();
            docProfile.Load(new Profile.Profile(m_ep.SessionKey).getEntity(m_ep.SessionKey));
            return docProfile.DocumentElement;
        }
        public override object  save(Stream in_Stream)
        {
            

                    XmlDocument xmlDocument = new XmlDocument();
                    xmlDocument.XmlResolver = null;
                    xmlDocument.Load(in_Stream);

                    // Status is required: an absent attribute yields an empty string, and
                    // Convert.ToInt32 then throws FormatException.
                    int status = Convert.ToInt32(xmlDocument.DocumentElement.GetAttribute("Status"));
                    
                    // The first child must be the user element; a comment or text node there makes
                    // the cast throw.
                    XmlElement elem = (XmlElement)xmlDocument.DocumentElement.FirstChild;

                    //Set Password, if LoginPassword is changed
                    if (elem.GetAttribute("LoginPassword") != String.Empty)
                    {
                        elem.SetAttribute("Password", elem.GetAttribute("LoginPassword"));
                    }
                    save(status, elem);
                    return null;
        }
        public object importFromAD(Stream in_Stream)
        {


            XmlDocument xmlDocument = new XmlDocument();
            xmlDocument.XmlResolver = null;
            xmlDocument.Load(in_Stream);

            int status = Convert.ToInt32(xmlDocument.DocumentElement.GetAttribute("Status"));

            XmlElement elem = (XmlElement)xmlDocument.DocumentElement.FirstChild;

            //Set Password, if LoginPassword is changed
            if (elem.GetAttribute("LoginPassword") != String.Empty)
            {
                elem.SetAttribute("Password", elem.GetAttribute("LoginPassword"));
            }
            save(status, elem);
            return null;
        }


        /// <summary>
        /// The scalar goes through Convert.ToBoolean, so a null result reads as false.
        /// </summary>
        public static bool userNameExists(string userName)
        {
            return Convert.ToBoolean(SQLDal.execSPRetScalar("stp_userNameExists",SQLDal.makeParam("@userName", SqlDbType.NVarChar,userName)));
        }
        public static bool userNameExists(string userName,int userId)
        {
            return Convert.ToBoolean(SQLDal.execSPRetScalar("stp_userNameExists",SQLDal.makeParam("@userName", SqlDbType.NVarChar, userName),SQLDal.makeParam("@userId", SqlDbType.Int, userId)));
        }

        public override XmlDocument getLegendSingle()
        {
            return base.getLegendSingle();

        }
        /// <summary>
        /// Returns a fixed XML string without any database call.
        /// </summary>
        public string getUserSettings()
        {
            return "<User Id='1' LoginName='DemoUser'/>";
        }
        public string SaveUserSettings(Stream in_Stream)
        {
            return "<LG Caption='Saved Successfull'/>";
        }   
    }
}
