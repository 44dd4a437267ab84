/*
 * Holds one event definition: its type name, the publishing control's id and the subscriber
 * control ids; the parameterless constructor leaves the subscriber list null.
 */
using System.Collections.Generic;

namespace CalraVia.SDC.Model
{
    /// <summary>
    /// Winnipeg Event Class
    /// </summary>
    internal class Event
    {
        #region Variables
        internal string EventType { get; set; }
        internal int PublisherId { get; set; }
        internal List<int> SubscriberIdList { get; set; }

        #endregion

        #region Constructor
        public Event()
        {
        }
        #endregion
    }
}
