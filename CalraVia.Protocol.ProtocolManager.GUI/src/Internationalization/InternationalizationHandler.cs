/*
 * Keeps a static list of LocalizedObj instances and re-applies localization to them on demand.
 * Adding, removing and localizing a single object all take the same lock, so they run one at a
 * time. The parameterless Internationalization walks the list in insertion order and calls the
 * single-object overload on each entry.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace CalraVia.Protocol.ProtocolManager.GUI.Internationalization
{
    [ComVisible(false)]
    public class InternationalizationHandler
    {
        /// <summary>
        /// Shared by every static member, so localizing one object and changing the list never
        /// overlap.
        /// </summary>
        static readonly object padlock = new object();
        static readonly List<LocalizedObj> _objList;
        static InternationalizationHandler()
        {
            _objList = new List<LocalizedObj>();
        }
        public static void AddObject(LocalizedObj o)
        {
            lock (padlock)
            {
                _objList.Add(o);
            }
        }
        public static void RemoveObject(LocalizedObj o)
        {
            lock (padlock)
            {
                _objList.Remove(o);
            }
        }
        public static void Internationalization(LocalizedObj o)
        {
            lock (padlock)
            {
                o.Localize();
            }
        }
        public static void Internationalization()
        {
            foreach (LocalizedObj o in _objList)
            {
                Internationalization(o);
            }
        }
    }
}
