using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Parser
{
	internal class OnItemAddEventArg
	{
        /// <summary>
        /// TheNode
        /// </summary>
        internal DynamicNode TheNode { get; set; }

        /// <summary>
        /// NodeEvent
        /// </summary>
        internal NodeEvent NodeEvent { get; set; }

        /// <summary>
        /// EntityId
        /// </summary>
        internal string EntityId { get; set; }
    }
}
