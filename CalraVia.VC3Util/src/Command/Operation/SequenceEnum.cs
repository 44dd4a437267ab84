using CyneVex;
using CalraVia.VC3Util.JSon;
using JSON = Newtonsoft.Json.JsonConvert;
using CalraVia.Logger;
using CalraVia.VC3Util.Configuration;

namespace CalraVia.VC3Util.Command.Operation
{
    public enum SequenceEnum
    {
        // Configuration sequences
        ConfLocalButton,
        ConfAddressed,
        ConfPoint2PointWithID,
        ConfConfigurators,
        ConfKO,
        CloseConf,
        // Scan Sequences
        CloseScan,
        // Diagnostic sequences
        DiagAddressed,
        DiagAdvanced,
        DiagLocalButton,
        DiagKO,
        // Scan Sequences
        ScanAddressed,
        // Scan by AID
        ScanAID,
        // Diagnostic by AID
        DiagAID,
        // Test sequences
        TestActuatorOFF,
        TestActuatorON
    }
}
