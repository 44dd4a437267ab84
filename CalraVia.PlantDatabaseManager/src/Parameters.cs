/*
 * Copies one parameter set from the data layer into a read-only object, keyed by item code,
 * firmware version and firmware release. The data-layer type has the same simple name, so the
 * constructor takes it by its qualified name.
 */
using System.Collections.Generic;
using CyneVex;

namespace CalraVia.PlantDatabaseManager
{
    /// <summary>The parameters of an item at one firmware version and release.</summary>
    public class Parameters
    {
        public Parameters(CyneVex.Parameters parameters)
        {
            ItemCode = parameters.ItemCode;
            FwVersion = parameters.FwVersion;
            FwRelease = parameters.FwRelease;
            ParameterList = parameters.GetParameters();
        }

        public int ItemCode { get; }
        public int FwVersion { get; }
        public int FwRelease { get; }
        public List<Parameter> ParameterList { get; }
    }
}
