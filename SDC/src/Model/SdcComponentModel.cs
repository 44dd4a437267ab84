/*
 * Plain data holder for one component placed in a step: its id, the owning step's id, its column,
 * its parsed configuration and the element name it was defined under.
 */
using CalraVia.GUIMasterComponent;
using CalraVia.Localizer.Manager;
using CalraVia.SdcComponent;
using System;

namespace CalraVia.SDC.Model
{
    internal class SDCComponentModel
    {
        internal SDCComponentModel()
        {
            // New models start active, and Step.GetSDCComponentIdFromColumnId returns only ids of
            // active models.
            Active = true;
        }

        internal int Column
        {
            get;
            set;
        }

        internal int Id
        {
            get;
            set;
        }

        internal int StepId
        {
            get;
            set;
        }

        internal SDCComponentConfiguration Configuration
        {
            get;
            set;
        }
        /// <summary>
        /// Type return just for organization purposes
        /// </summary>
        internal string ControlType
        {
            get;
            set;
        }

        internal bool Active
        {
            get;
            set;
        }
    }
}
