/*
 * Names the plant-operation scenarios: configuration, diagnosis, scan, test and calibration. They
 * are numbered from 0 in declaration order, and each alias shares the value of the member it
 * names.
 */
using CalraVia.VC3Util.JSon;
using CyneVex;
 
namespace CalraVia.VC3Util.Command.Operation
{
    public enum ScenarioEnum
    {
        /// <summary>
        /// ConfPoint2PointByAddress is 0 and SCAN_ENV_AND_INT is 16. Inserting a member shifts the
        /// values after it and those of their aliases.
        /// </summary>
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
        ScanPoint2PointWithID,
        SCAN_UNKNOW,
        SCAN_ENV_AND_INT,

        // names used by callers (the GUIDirector's plant engine commands)
        SEND_CONFIG = ConfPoint2PointByAddress,
        /// <summary>
        /// An alias equals its target, so ToString on such a value may give either name.
        /// </summary>
        SEND_CONFIG_MAGICO = ConfPoint2PointWithID,
        SEND_CONFIG_BY_BUTTON = ConfLocalButton,
        DIAGNOSIS = DiagPoint2PointByAddress,
        DIAGNOSIS_MAGICO = DiagPoint2PointWithID,
        DIAGNOSIS_BY_BUTTON = DiagLocalButton,
        SCAN_WHOLE_PLANT = ScanPlant,
        SCAN_SINGLE_AID = ScanByAID,
        SCAN_POINT_TO_POINT = ScanPoint2PointByAddress,
        TEST_ACTUATOR = TestDevice
    }
}
