/*
 * Holds an operation's results as entities, each a loosely typed list of values. Both constructors
 * leave Entities as an empty list, not null.
 */
using System.Collections.Generic;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// An operation whose results are entities read from the device.
    /// </summary>
    public class EntitiesBasedOperationInfo : ProtocolOperationInfo
    {
        public EntitiesBasedOperationInfo()
        {
            Entities = new List<EntityInfo>();
        }

        /// <summary>
        /// The this() call creates Entities before OpCode is set. The base parameterless
        /// constructor also runs, so the message lists exist too.
        /// </summary>
        public EntitiesBasedOperationInfo(OperationType opCode) : this()
        {
            OpCode = opCode;
        }

        public List<EntityInfo> Entities { get; set; }
    }

    public class EntityInfo
    {
        public EntityInfo(List<object> infos)
        {
            Infos = infos;
        }

        public List<object> Infos { get; set; }
    }
}
