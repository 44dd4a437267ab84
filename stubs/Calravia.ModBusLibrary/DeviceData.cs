// Stand-in for the data classes of the Modbus device library Calravia.ModBusLibrary:
// the device's functions, monitored items, parameters, tests and favourites, as the library fills them.
using System;
using System.Collections;

namespace Calravia.ModBusLibrary
{
    public class cDeviceData
    {
        public int ObjectCode;
        public ArrayList SubDevice = new ArrayList();
        public ArrayList Functionality = new ArrayList();
        public ArrayList Tests = new ArrayList();
        public bool CurveIT_Available;
        public bool CurveIG_Available;
        public bool CurveIDn_Available;
    }

    public class cFunctionality
    {
        public int Group;
        public int FunctionInsideGroup;
        public string Name;
        public ArrayList Monitored_Item_Readable = new ArrayList();
        public ArrayList Monitored_Item_Writeable = new ArrayList();
    }

    public class cMonitored_Item_RW
    {
        public int ID;
        public bool ForceRead;
        public ArrayList Parameters = new ArrayList();
    }

    public class cParameter_RW
    {
        public int ID;
        public string Name;
        public int Complexity;
        public object Value;
        public bool ForceWrite;
        /// <summary>Whether the data cycle reads the parameter.</summary>
        public bool IsFavorite = true;
    }

    public class cFavorite
    {
        public bool IsFavorite = true;
        public int MonitoItemID;
        public int ParameterID;
        public int Group;
        public int FunctionInsideGroup;
        public int Complexity;
    }

    public class cTest
    {
        public int Id_Test;
        public string Name;
        public int Name_IDS;
        public string Description;
        public int Description_IDS;
        /// <summary>The test's type as the device numbers it (the configurator's ModbusTestType).</summary>
        public int Type;
        public cTestParam Dato2_MSB;
        public cTestParam Dato2_LSB;
    }

    public class cTestParam
    {
        public string Description;
        public int Description_IDS;
        public cGoodValue Good_Value = new cGoodValue();
        /// <summary>0: a number in the range; 1: an item of CollectionValue.</summary>
        public int TypeParam;
        public string Unit;
    }

    public class cGoodValue
    {
        public int Max_Length_String;
        public int Max_Range;
        public int Min_Range;
        public ArrayList CollectionValue = new ArrayList();
    }

    public class cItemList
    {
        public object Value;
        public string Description;
        public int Description_IDS;
    }
}
