/*
 * Declares getting and saving string values by session key and key.
 */
using System;

namespace MIVERIX.Operational.Data
{
	public interface IData
	{
		string getData(Guid sessionKey, string key);
		void saveData(Guid sessionKey, string key, object value );
		void saveData(Guid sessionKey, string key, string value);
	}
}
