/*
 * Plain holder of hierarchy settings; HierarchyEntity reads only SessionKey.
 */
using System;

namespace MIVERIX.SYVELIN.Hierarchies.Common {

	public class HierarchyParams {
		public Guid SessionKey;
		public int entityId = -1;
		public int viewId;
		public string Path;
	} //parameters
}
