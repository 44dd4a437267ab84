/*
 * Loads every Db_Info row through an EntitySpaces collection and returns a dictionary mapping each
 * Param to its Value.
 */
using System.Collections.Generic;
using EntitySpaces.Core;
using CalraVia.Data.ESMetadata;

namespace CalraVia.Data.MetadataAdapter
{
	public class DbInfo
	{         
         public static Dictionary<string, int> GetDbInfo()
		{
          Db_InfoCollection coll = new  Db_InfoCollection();          
          coll.LoadAll();
          Dictionary<string, int> dbInfo = new Dictionary<string, int>();
          foreach (Db_Info info in coll)          
          {
              // A null Value is stored as -1; a repeated Param makes Add throw ArgumentException.
              dbInfo.Add(info.Param, info.Value ?? -1);
          }
          return dbInfo;
          }

	}
}
