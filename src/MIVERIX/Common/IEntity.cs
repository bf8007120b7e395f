/*
 * Declares a stream-based entity contract: reads, id-keyed extended lookups returning a stream or
 * string, saving a stream, and validation by names and site id.
 */
using System.IO;
using System.Runtime.CompilerServices;

namespace MIVERIX.Common
{
	public interface IEntity
	{
		Stream getEntity();

		Stream getEntity(Stream stream);

		Stream getEntityExtended(int entityId);

		string getEntityExtended2(int entityId);

		void save(Stream stream);

		Stream validate(string entityName, string name, int siteId);
	}
}
