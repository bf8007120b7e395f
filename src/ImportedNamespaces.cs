// Namespaces that the parts import but from which they use no type: each is declared here,
// empty, so that the using directives that name them compile.
namespace MIVERIX.SYVELIN.Entities.Dashboard { }
namespace MIVERIX.SYVELIN.Entities.Presentation { }
namespace MIVERIX.SYVELIN.Entities.Document { }
namespace MIVERIX.SYVELIN.Entities.Datasets { }
namespace MIVERIX.SYVELIN.Entities.DataSource.Cube.DSStructures { }
namespace MIVERIX.SYVELIN.Entities.DataSource.Cube.DSServices { }
namespace MIVERIX.SYVELIN.Entities.DataSource.Cube.MdxExpressions { }
namespace MIVERIX.SYVELIN.Exceptions { }
namespace MIVERIX.SYVELIN.DAL { }
namespace MIVERIX.Web.WebCtrl { }
namespace MIVERIX.Web.BusinessLogic { }
namespace Miverix.Misc { }
namespace Miverix.OD { }
namespace MIVERIX.Operational.ODT { }
namespace MIVERIX.Data.SqlClient { }
namespace MIVERIX.Data.OleDb { }
