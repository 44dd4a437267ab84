/*
 * Declares public callbacks for VC3 operations: a status report with severity, flags, the current
 * BTDevice and a message, plus forced-save requests, execution start, progress typed by
 * ProgressEventType, and connection changes per device id.
 */
using CyneVex;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.GUIDirector.Utilities
{
    public delegate void VC3EventHandler(string operation, Severity severity, bool isVC3CoreCallback, bool isEndExecute, bool isActionRequired, bool isNoCallback, bool isAbortOrError, BTDevice currentDevice, string message);

    public delegate void VC3ForceSaveRequestedEventHandler(bool showVC3CoreTaskWorking);

    public delegate void VC3ExecuteStartedEventHandler(string operation);

    public delegate void VC3ProgressEventHandler(ProgressEventType type, string value, string optionalText, bool showMaxValue);

    public delegate void VC3ConnectionStateChangedEventHandler(bool isPlantConnected, string idDevice);
}
