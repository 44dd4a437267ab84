/*
 * Keeps one process-wide table of steps set hidden or shown: AddStepVisibility records or clears a
 * setting, and GetNotVisibleSteps lists the hidden ones.
 */
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.ModbusBehavior.Graphic
{
    /// <summary>Which steps of the screen the logged-in level sees; a step without a setting is shown.</summary>
    public class StepVisibilityManager
    {
        private static readonly StepVisibilityManager _instance = new StepVisibilityManager();
        private readonly Dictionary<int, bool> _visibility = new Dictionary<int, bool>();

        public static StepVisibilityManager GetInstance()
        {
            return _instance;
        }

        public void AddStepVisibility(int stepId, bool? visible)
        {
            // A null setting removes the step, so it is shown again, and a repeated id keeps its
            // latest value; (3,false), (5,true), (3,null) leaves no hidden step.
            if (visible == null)
                _visibility.Remove(stepId);
            else
                _visibility[stepId] = (bool)visible;
        }

        public List<int> GetNotVisibleSteps()
        {
            // The ids come in dictionary order, not sorted.
            return _visibility.Where(v => !v.Value).Select(v => v.Key).ToList();
        }
    }
}
