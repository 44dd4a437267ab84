using System.Collections.Generic;
using System.Linq;

namespace CalraVia.SDC.Model
{
    /// <summary>
    /// events collection, to be used in various ways
    /// </summary>
    internal class Events
    {
        /// <summary>
        /// a list of events
        /// </summary>
        internal List<Event> EventList { get; set; }

        internal Events()
        {
            EventList = new List<Event>();
        }

        internal void Add(Event e)
        {
            var eventFound = GetEvent(e.PublisherId, e.EventType);
            if (eventFound == null)
            {
                EventList.Add(e);
                return;
            }

            eventFound.SubscriberIdList.AddRange(e.SubscriberIdList);
        }

        internal List<int> GetSubscribers(int publisherId, string eventType)
        {
            var subscriberList = new List<int>();
            foreach (var eventTemp in EventList)
            {
                if (eventTemp.PublisherId == publisherId
                    && eventTemp.EventType == eventType)
                {
                    subscriberList.AddRange(eventTemp.SubscriberIdList);
                }
            }

            return subscriberList;
        }
        /// <summary>
        /// it's assumed that there could be more events with the same publisher and subscriber ids
        /// with a different event type => in this case a "List" object is returned
        /// </summary>
        /// <param name="publisherId"></param>
        /// <param name="eventType"></param>
        /// <returns></returns>
        internal List<Event> GetEvents(int publisherId, string eventType)
        {
            return EventList.Where(ev => ev.PublisherId == publisherId && ev.EventType == eventType).ToList();
        }

        internal Event GetEvent(int publisherId, string eventType)
        {
            return EventList.Where(ev => ev.PublisherId == publisherId && ev.EventType == eventType).FirstOrDefault();
        }
    }
}
