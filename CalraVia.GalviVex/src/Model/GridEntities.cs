/*
 * Holds the model's grid entities in two collections kept in step: a dictionary for lookup by Id
 * and a list that keeps order and can be sorted. AddEntity rejects a duplicate Id before touching
 * either, and removal deletes from the dictionary first and then from the list. Queries filter the
 * list by tab page or cell key, and sorting, when requested, reorders the internal list in place
 * with GridEntity.Compare.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalraVia.Core.Exceptions;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.Model
{
	internal sealed class GridEntities
	{
		readonly Dictionary<int, GridEntity> _gridEntityDict;
		readonly List<GridEntity> _gridEntityList;


		internal GridEntities()
		{
			_gridEntityDict = new Dictionary<int, GridEntity>();
			_gridEntityList = new List<GridEntity>();
		}

		#region Modifiers methods

        /// <summary>
        /// Gets the number of entities on the Model
        /// </summary>
        /// <returns></returns>
        internal int GetNumberOfEntities()
        {
            return _gridEntityList.Count;
        }

		/// <summary>
		/// Next order is one past the highest Order: orders 3 and 7 give 8, and an empty collection
		/// gives 1.
		/// </summary>
		internal int GetNextEntityOrder()
		{
			return GetMaxEntityOrder() + 1;
		}
		
		/// <summary>
		/// Sorted Ids minus the given ones, keeping the sorted order.
		/// </summary>
		internal List<int> GetRemainingIds(List<int> idToBeDeleted)
		{
			List<int> ret = GetGridEntitiesIdsSorted();
			
			return ret.Except(idToBeDeleted).ToList();
		}
		
		internal void AddEntity(GridEntity entity)
		{
			// Checked before either collection changes, so a rejected entity leaves both
			// untouched.
			if (_gridEntityDict.ContainsKey(entity.Id))
			{
				throw new BTException(string.Format(Localize.GetString("err.AddEntitySameId"), entity.Id));
			}
			
			_gridEntityDict.Add(entity.Id, entity);
			_gridEntityList.Add(entity);
		}

        internal int GetNumberOfEntitiesFromTabId(int tabId)
        {
            return GetGridEntitiesIdsOfPage(tabId, false).Count;
        }

		/// <summary>
		/// Unknown Ids throw a BTException rather than returning null, so RemoveEntity(int) also
		/// throws for a missing Id.
		/// </summary>
		internal GridEntity GetEntity(int id)
		{
			if (_gridEntityDict.ContainsKey(id))
			{
				return _gridEntityDict[id];
			}
			
			throw new BTException(string.Format("The entity with id={0} doesn't exists", id));
		}
		
		internal List<GridEntity> GetGridEntitiesSorted()
		{
			return GetGridEntities(true);
		}

		/// <summary>
		/// Returns the internal list itself, not a copy; with sort true it is reordered in place
		/// first, which changes the order seen by every later caller.
		/// </summary>
		internal List<GridEntity> GetGridEntities(bool sort)
		{
			if (sort)
			{
				SortEntities();
			}
			
			return _gridEntityList;
		}

		internal List<GridCellEntity> GetGridCellEntitiesByKey(string key)
		{
			List<GridCellEntity> ret = new List<GridCellEntity>();
			foreach (GridEntity ge in GetGridEntities(false))
			{
				GridCellEntity gce = ge.GetGridCellEntityByKey(key);
				
				if (gce != null)
				{
					ret.Add(gce);
				}
			}
			
			return ret;
		}

        internal List<GridCellEntity> GetAllGridCellEntities()
        {
            List<GridCellEntity> ret = new List<GridCellEntity>();
            foreach (GridEntity ge in GetGridEntities(false))
            {
                foreach (GridCellEntity gce in ge.Entities)
                {
                    ret.Add(gce);
                }
            }

            return ret;
        }

		internal List<GridEntity> GetAllEntitiesInPageSorted(int tabPageId)
		{
			return GetAllEntitiesInPage(tabPageId, true);
		}
		
		internal List<GridEntity> GetAllEntitiesInPage(int tabPageId, bool sort)
		{
			// The matching entities are copied into a new list, so the caller can change it
			// without affecting the collection.
			IEnumerable<GridEntity> query = from ntt
                                            in GetGridEntities(sort)
                                            where ntt.TabPageId == tabPageId
                                            select ntt;
			return query.ToList();
		}
		
		internal List<int> GetGridEntitiesIdsSorted()
		{
			IEnumerable<int> query = from tp
									 in GetGridEntitiesSorted()
									 select tp.Id;
			return query.ToList();
		}
		
		internal List<int> GetGridEntitiesIdsOfPage(int tabPageId, bool sort)
		{
			IEnumerable<int> query = from tp
									 in GetGridEntities(sort)
									 where tp.TabPageId == tabPageId
									 select tp.Id;
			return query.ToList();
		}
		
		/// <summary>
		/// The Ids are collected before removal, so the removals do not disturb the enumeration.
		/// </summary>
		internal List<int> RemoveAllEntities()
		{
			List<int> ret = GetGridEntitiesIdsSorted();
			RemoveEntities(ret);
			return ret;
		}
		
		internal List<int> RemoveAllEntitiesOfPage(int tabId)
		{
			List<int> ret = GetGridEntitiesIdsOfPage(tabId, false);
			RemoveEntities(ret);
			return ret;
		}
		
		internal bool RemoveEntities(List<int> ids)
		{
			bool removed = true;
			foreach (int id in ids)
			{
				// After the first false result, the short-circuit && skips RemoveEntity for the
				// remaining ids, and the method returns false.
				removed = removed && RemoveEntity(id);
			}
			return removed;
		}
		
		internal bool RemoveEntity(int id)
		{
			return RemoveEntity(GetEntity(id));
		}
		
		bool RemoveEntity(GridEntity gridEntity)
		{
			// The list is only touched when the dictionary removal succeeded.
			return RemoveEntityFromDictionary(gridEntity) && RemoveEntityFromList(gridEntity);
		}
		
		bool RemoveEntityFromList(GridEntity gridEntity)
		{
			return _gridEntityList.Contains(gridEntity) && _gridEntityList.Remove(gridEntity);
		}
		
		bool RemoveEntityFromDictionary(GridEntity gridEntity)
		{
			return _gridEntityDict.ContainsKey(gridEntity.Id) && _gridEntityDict.Remove(gridEntity.Id);
		}
		
		void SortEntities()
		{
			_gridEntityList.Sort(GridEntity.Compare);
		}
		
		int GetMaxEntityOrder()
		{
			// Max would throw on an empty list, so an empty collection yields 0.
			if (_gridEntityList.Count == 0)
			{
				return 0;
			}
			
			return _gridEntityList.Max(tp => tp.Order);
		}
		#endregion
	}
}
