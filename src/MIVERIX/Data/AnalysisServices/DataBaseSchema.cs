/*
 * Wraps stored procedures that return cube, dimension and member metadata for a session as XML
 * streams, and reshapes or checks that XML. getBranch turns the flat, Level-tagged member list
 * from the database into a nested tree through the recursive appendChild. validate sends a query
 * document through three validation procedures in turn. It writes back Ids, drops dimensions and
 * members by the status each one returns, expands partial members into their top descendants and
 * appends hierarchies for partly authorised dimensions. Every database call goes through SQLDal
 * with parameters built by SQLDal.makeParam.
 */
using System;
using System.Data;
using System.Xml;
using System.Data.SqlClient;
using System.IO;
using System.Data.OleDb;
using System.Text;
using Microsoft.AnalysisServices.AdomdClient;
using System.Runtime.InteropServices;

namespace MIVERIX.Data.AnalysisServices
{
    public class DataBaseSchema
    {
        public DataBaseSchema()
        {
        }

        public static Stream getCubes(Guid sessionKey, int dataSourceId)
        {
            string procName = "stp_getProfileCubes_";
            SqlParameter[] param = new SqlParameter[2];
            param[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
            param[1] = SQLDal.makeParam("@dataSourceId", SqlDbType.Int, dataSourceId);

            return SQLDal.execSPRetStream(procName, param);
        }

        public static Stream getCubeSchema(Guid sessionKey, int dataSourceId, int cubeId)
        {
            string procName = "stp_getProfileCubes";
            SqlParameter[] param = new SqlParameter[3];
            param[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
            param[1] = SQLDal.makeParam("@dataSourceId", SqlDbType.Int, dataSourceId);
            param[2] = SQLDal.makeParam("@cubeId", SqlDbType.Int, cubeId);

            return SQLDal.execSPRetStream(procName, param);
        }

        /// <summary>
        /// The cubeId of -1 is handed to the procedure unchanged; what it selects is decided there.
        /// </summary>
        public static Stream getCubeSchema(Guid sessionKey, int dataSourceId)
        {
            return getCubeSchema(sessionKey, dataSourceId, -1);
        }

        public static Stream search(Guid sessionKey, int dimensionId, int level, string searcedString)
        {
            string procName = "stp_searchMember";
            SqlParameter[] param = new SqlParameter[4];
            param[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
            param[1] = SQLDal.makeParam("@dimensionId", SqlDbType.Int, dimensionId);
            param[2] = SQLDal.makeParam("@level", SqlDbType.Int, level);
            param[3] = SQLDal.makeParam("@searcedString", SqlDbType.NVarChar, searcedString);

            return SQLDal.execSPRetStream(procName, param);
        }

        /// <summary>
        /// The Hierarchy root is created in treeDom but never attached, so each AppendChild in
        /// appendChild moves a node out of the loaded list into the tree. Only root's first child
        /// is returned: later top-level nodes stay under the unattached root, and an empty list
        /// yields null.
        /// </summary>
        public static XmlElement getBranch(Guid sessionKey, int memberId, int depth)
        {
            XmlDocument treeDom = new XmlDocument();
            treeDom.Load(SQLDal.execSPRetStream("stp_getProfileMemberBranch", SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey), SQLDal.makeParam("@memberId", SqlDbType.Int, memberId), SQLDal.makeParam("@depth", SqlDbType.Int, depth)));
            XmlElement root = treeDom.CreateElement("Hierarchy");
            root.SetAttribute("Level", Convert.ToString(-1));

            appendChild(root, treeDom.DocumentElement, -1);
            return (XmlElement)root.FirstChild;
        }

        public static XmlElement getBranch(Guid sessionKey, int memberId)
        {
            return getBranch(sessionKey, memberId, -1);
        }

        public static Stream getMemberParent(Guid sessionKey, int memberId)
        {
            string procName = "stp_getProfileMemberParent";
            SqlParameter[] param = new SqlParameter[2];
            param[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
            param[1] = SQLDal.makeParam("@memberId", SqlDbType.Int, memberId);

            return SQLDal.execSPRetStream(procName, param);
        }

        /// <summary>
        /// Depth 1 is passed to the branch procedure in place of the default -1.
        /// </summary>
        public static XmlElement getMemberChildren(Guid sessionKey, int memberId)
        {
            return getBranch(sessionKey, memberId, 1);
        }

        /// <summary>
        /// level is the lowest Level a node must have to be placed under parent. Example with
        /// levels 0,1,1,0: the first 0 goes under root, both 1s go under it, and the last 0 stops
        /// the level-1 call and returns to the root loop, where it becomes a second top-level node.
        /// </summary>
        private static void appendChild(XmlElement parent, XmlElement list, int level)
        {
            XmlElement node = (XmlElement)list.ChildNodes[0];
            while (node != null)
            {
                int ncurrlevel = Convert.ToInt32(node.GetAttribute("Level"));

                if (ncurrlevel >= level)
                {
                    appendChild((XmlElement)parent.AppendChild(node), list, ncurrlevel + 1);
                    // Rereading FirstChild works because AppendChild has moved node out of list,
                    // so the first remaining child is the next unplaced node, including one that a
                    // deeper call stopped at.
                    node = (XmlElement)list.FirstChild;
                }
                else
                    break;
            }
        }

        /// <summary>
        /// Changes xmlDoc in place and returns true when any dimension or member was removed or
        /// expanded. The root element must carry a numeric CubeId, since Convert.ToInt32 throws on
        /// the empty string GetAttribute returns when it is missing.
        /// </summary>
        public static bool validate(Guid sessionKey, XmlDocument xmlDoc)
        {
            bool found = false;
            
            //validate dimensions
            XmlNodeList dims = xmlDoc.GetElementsByTagName("Dimension");
            StringBuilder validDims = new StringBuilder();
            validDims.Append("<Dimensions>");
            for(int i=0;i<dims.Count;i++)
            {
                XmlElement dim = (XmlElement)dims[i];
                // CloneNode(false) keeps the element and its attributes but drops its children, so
                // only each dimension's own attributes are sent.
                validDims.Append(dim.CloneNode(false).OuterXml);
            }
            validDims.Append("</Dimensions>");
            string strValidDims = validDims.ToString();

            int cubeId = Convert.ToInt32(xmlDoc.DocumentElement.GetAttribute("CubeId"));

            XmlDocument doms = new XmlDocument();
            doms.Load(SQLDal.execSPRetStream("stp_validateDimension", SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey),SQLDal.makeParam("@cubeId", SqlDbType.Int, cubeId),SQLDal.makeParam("@xml", SqlDbType.NText, strValidDims)));
            // Response rows are matched to dims by position, so the procedure must return one row
            // per dimension in the same order.
            XmlNodeList dimsValid = doms.DocumentElement.ChildNodes;
            for(int i=0;i<dims.Count;i++)
            {
                XmlElement dim = (XmlElement)dims[i];
                XmlElement dimValid = (XmlElement)dimsValid[i];
                dim.SetAttribute("Id", dimValid.GetAttribute("Id"));

                int status = Convert.ToInt32(dimValid.GetAttribute("STATUS"));
                // A denied dimension throws unless it lies under the slicers, where the branch below
                // removes it as it removes a dimension with KPIs-only access.
                if(status!=(int)Status.SBSS_NONE)
                {
                    if(status==(int)Status.SBSS_DENIED && getNodeAncesstorType(dim.ParentNode)!=XMDXLNodeType.xmdxlSlicer)
                    {
                        throw(new Exception("User is not authorised to access the dimension " + dim.GetAttribute("UniqueName")));
                    }
                    else if(status==(int)Status.SBSS_KPIS_ONLY || (status==(int)Status.SBSS_DENIED && getNodeAncesstorType(dim.ParentNode)==XMDXLNodeType.xmdxlSlicer)) //remove the dim if user has kpis only authorization
                    {
                        dim.ParentNode.RemoveChild(dim);
                        dimValid.ParentNode.RemoveChild(dimValid);
                        // dims comes from GetElementsByTagName and dimsValid is ChildNodes, and
                        // both are live lists, so both shrink by one here. Stepping i back keeps
                        // the next dimension and its row at the same index. Removing a dimension
                        // also removes the Member elements under it, so those never reach the
                        // member check.
                        i-=1;

                        found = true;
                    }
                }
            }

            //validate members
            XmlNodeList mems = xmlDoc.GetElementsByTagName("Member");
            validDims = new StringBuilder();
            validDims.Append("<Members>");
            for(int i=0;i<mems.Count;i++)
            {
                XmlElement mem = (XmlElement)mems[i];
                validDims.Append(mem.CloneNode(false).OuterXml);
            }
            validDims.Append("</Members>");


            // Loading doms again replaces the dimension response, which is no longer needed.
            doms.Load(SQLDal.execSPRetStream("stp_validateMember", SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey),SQLDal.makeParam("@cubeId", SqlDbType.Int, cubeId),SQLDal.makeParam("@xml", SqlDbType.NText, validDims.ToString())));
            XmlNodeList memsValid = doms.DocumentElement.ChildNodes;
            // j walks response rows, one per member sent, while i follows the live mems list,
            // which shrinks and grows as members are removed or expanded.
            for(int i=0,j=0;i<mems.Count;++i,++j)
            {
                XmlElement mem = (XmlElement)mems[i];
                XmlElement memValid = (XmlElement)memsValid[j];
                mem.SetAttribute("Id", memValid.GetAttribute("Id"));

                int status = Convert.ToInt32(memValid.GetAttribute("STATUS"));
                switch(status)
                {
                    case ((int)Status.SBSS_KPIS_ONLY):
                    case ((int)Status.SBSS_DENIED):
                    {
                        //remove the member
                        mem.ParentNode.RemoveChild(mem);
                        i-=1;
                        // With i stepped back, the loop's ++i returns to the same index, which now
                        // holds the member that followed the removed one.
                        mems = xmlDoc.GetElementsByTagName("Member");
                        found = true;
                        break;
                    }
                    case ((int)Status.SBSS_PARTIAL):
                    {
                        int memId = Convert.ToInt32(memValid.GetAttribute("Id"));
                        //get tops down
                        XmlDocument treeDom = new XmlDocument();
                        XmlNodeList topDown = null;
                        treeDom.Load(SQLDal.execSPRetStream("stp_getProfileTopDescendans", SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey), SQLDal.makeParam("@memberId", SqlDbType.Int, memId)));
                        topDown = treeDom.DocumentElement.ChildNodes;
                        for(int k=0;k<topDown.Count;k++)
                        {
                            // Each import goes directly after mem, so the descendants end up in
                            // reverse of response order, and the shallow import carries their
                            // attributes but no children.
                            mem.ParentNode.InsertAfter(xmlDoc.ImportNode(topDown[k],false),mem);
                            // Example: a partial member at index 3 with two imported Member nodes
                            // takes i from 3 to 5. The removal shifts them to 3 and 4, i-=1 gives
                            // 4, and ++i lands on 5, the next original member, so imported nodes
                            // are never checked against response rows.
                            i+=1;
                        }
                        mem.ParentNode.RemoveChild(mem);
                        i-=1;
                        found = true;

                        break;
                    }
                    default:
                    {
                        break;
                    }
                }
            }


            //validate partially authorised dimensions
            doms.Load(SQLDal.execSPRetStream("stp_validatePartiallyAuthDimensions", SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey), SQLDal.makeParam("@cubeId", SqlDbType.Int, cubeId),SQLDal.makeParam("@xml", SqlDbType.NText, strValidDims)));
            dimsValid = doms.DocumentElement.ChildNodes;
            // All returned hierarchies are deep-imported under the first Dimension left in the
            // document.
            XmlElement hierarchyNode = (XmlElement)xmlDoc.GetElementsByTagName("Dimension")[0];
            for(int i=0;i<dimsValid.Count;i++)
            {                
                XmlElement hierarchyValid = (XmlElement)dimsValid[i];
                hierarchyNode.AppendChild(xmlDoc.ImportNode(hierarchyValid,true));
            }

            return found;
        }

        /// <summary>
        /// Walks up from elem through its ancestors and returns on the first Cols, Rows or Slicers
        /// name. It starts with elem itself, and reaching the null parent above the document gives
        /// xmldxlNone.
        /// </summary>
        private static XMDXLNodeType getNodeAncesstorType(XmlNode elem)
        {
            if(elem==null)
                return XMDXLNodeType.xmdxlNone;

            switch(elem.Name)
            {
                case "Cols":
                case "Rows":
                {
                    return XMDXLNodeType.xmdxlAxis;
                }
                case "Slicers":
                {
                    return XMDXLNodeType.xmdxlSlicer;
                }
                default:
                {
                    return getNodeAncesstorType(elem.ParentNode);
                }
            }
        }
    }

    /// <summary>
    /// Result of getNodeAncesstorType: the kind of the nearest enclosing axis or slicer element, or
    /// none.
    /// </summary>
    public enum XMDXLNodeType
    {
        xmdxlNone   = 0,
        xmdxlAxis   = 1,
        xmdxlSlicer = 2
    }
}
