/*
 * Declares a callback carrying an event id and a name-to-value parameter dictionary.
 */
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Protocol
{
    internal delegate void ProtocolEventRaisedHandler(string id, Dictionary<string, object> pars);
}
