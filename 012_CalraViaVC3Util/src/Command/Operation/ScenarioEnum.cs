using CalraVia.VC3Util.JSon;
using CyneVex;
 
namespace CalraVia.VC3Util.Command.Operation
{
    public enum ScenarioEnum
    {
        ConfPoint2PointByAddress,
        ConfPoint2PointWithID,
        ConfLocalButton,
        DiagPoint2PointByAddress,
        DiagPoint2PointWithID,
        DiagLocalButton,
        ScanPlant,
        TestDevice,
        Calibration,        
        ConfPPTSCE,
        ConfF422RoutingMap,
        ScanByAID,
        ScanByLocalButton,
        ScanPoint2PointByAddress,
        ScanPoint2PointWithID
    }
}
