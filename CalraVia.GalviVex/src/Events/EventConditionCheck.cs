/*
 * Collects the model entities an event affects: the parameter named by its target when no entity
 * id is set, otherwise the grid cells keyed by that target in the dynamic node with that entity
 * id.
 */
using CalraVia.GalviVex.Model;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using System.Collections.Generic;

namespace CalraVia.GalviVex.Events
{
    internal class EventConditionCheck
    {
        internal static List<ModelEntity> GetAffectedTargets(Entities model, Event e)
        {
            List<ModelEntity> result = new List<ModelEntity>();
            // Find target parameter
            if (string.IsNullOrEmpty(e.EntityID))
            {
                var target = model.GetParameter(e.Target);
                // An unknown parameter leaves the list empty rather than returning null.
                if (target != null)
                    result.Add(target);
            }
            else
            {
                var dynamic = model.GetDynamicNodeByEntityModelId(e.EntityID);
                var cells = dynamic.GetGridCellEntitiesByKey(e.Target);
                cells.ForEach(result.Add);
            }
            return result;
        }
    }
}
