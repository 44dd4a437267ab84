using System.Collections.Generic;

namespace CalraVia.GUI.ConnectionManager
{
    /// <summary>The user asked for an operation on the VC3 gateway ("connect" or "disconnect") with its values.</summary>
    public delegate void VC3CoreExecuteRequiredEventHandler(object sender, string operation, List<string> operationVar);
}
