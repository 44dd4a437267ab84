/*
 * Adapts Modbus library test records (cTest, cTestParam) into the CalraVia test model. A
 * ModbusTest copies the record's identity fields and wraps its two data-2 bytes as
 * ModbusTestParameter entries tagged Msb or Lsb. These entries live in the inherited
 * ParameterList, and the Dato_2 properties look them up there by tag. AddNewParameter replaces any
 * entry with the same tag. Each parameter converts between its byte Value and display text, either
 * as a plain number or through a matching menu item's description.
 */
using Calravia.ModBusLibrary;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Tests;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace CalraVia.ModbusTests
{
    public enum ModbusTestType
    {
        Generic,
        Specific
    }
    public class ModbusTest : Test
    {
        private ModbusTestParameter _dato_2_MSB;
        private ModbusTestParameter _dato_2_LSB;

        public ModbusTest() : base() { }
        /// <summary>
        /// Builds LSB before MSB, each through its private setter, so both are appended to
        /// ParameterList in the order [Lsb, Msb].
        /// </summary>
        public ModbusTest(cTest test)
        {   
            Dato_2_LSB = new ModbusTestParameter(test.Dato2_LSB, ModbusTestParameterType.Lsb);
            Dato_2_MSB = new ModbusTestParameter(test.Dato2_MSB, ModbusTestParameterType.Msb);
            Id = test.Id_Test;
            Name = test.Name;
            Name_IDS = test.Name_IDS;
            Description = test.Description;
            Description_IDS = test.Description_IDS;
            // The numeric cast maps 0 to Generic and 1 to Specific; any other number yields an
            // unnamed enum value rather than an error.
            Type = (ModbusTestType)test.Type;
        }
        public ModbusTestType Type { get; set; }
        public ModbusTestParameter Dato_2_MSB
        {
            // Reads from ParameterList rather than the backing field, so it reflects whatever
            // entry currently carries the Msb tag.
            get { return GetParameterFromType(ModbusTestParameterType.Msb); }
            private set
            {
                _dato_2_MSB = value;
                AddNewParameter(_dato_2_MSB);
            }
        }
        public Calravia.ModBusLibrary.Library.enErrorSendTest TestResult { get; set; }
        public ModbusTestParameter Dato_2_LSB
        {
            get { return GetParameterFromType(ModbusTestParameterType.Lsb); }
            private set 
            {
                _dato_2_LSB = value;
                AddNewParameter(_dato_2_LSB);
            }
        }
        public int Dato1 { get; set; }
        public int WriteOther { get; set; }

        /// <summary>
        /// Returns the first ModbusTestParameter with the given tag, or null when the list is null,
        /// empty or has no such entry.
        /// </summary>
        public ModbusTestParameter GetParameterFromType(ModbusTestParameterType type)
        {
            if (ParameterList == null) return null;
            if (ParameterList.Count == 0) return null;

            IEnumerable<ModbusTestParameter> query = (from par in ParameterList
                                                      where (par is ModbusTestParameter) && (par as ModbusTestParameter).TestParameterType == type
                                                      select par as ModbusTestParameter);
            if (query.Count() == 0) return null;
            return query.ToList<ModbusTestParameter>()[0];
        }

        public void RemoveParameterFromType(ModbusTestParameterType type)
        {
            // Rebuilds the list with only the ModbusTestParameter entries whose tag differs.
            // Entries of any other TestParameter type are dropped as well, and ParameterList
            // becomes a new list object.
            IEnumerable<TestParameter> query = (from par in ParameterList
                                                where (par is ModbusTestParameter) && (par as ModbusTestParameter).TestParameterType != type
                                                select par);
            ParameterList = query.ToList<TestParameter>();
        }

        public void AddNewParameter(ModbusTestParameter par)
        {
            // Keeps one entry per tag by removing the old entry and appending the new one. For
            // example, [Lsb, Msb] with a new Lsb added becomes [Msb, Lsb].
            if (GetParameterFromType(par.TestParameterType) == null)
            {
                ParameterList.Add(par);
                return;
            }
            else
            {
                RemoveParameterFromType(par.TestParameterType);
                ParameterList.Add(par);
            }

        }
    }

    public class ModbusTestParameter : TestParameter
    {
        public ModbusTestParameter() 
            : base() {}
        public ModbusTestParameter(cTestParam testParam, ModbusTestParameterType testParameterType)
            : this() 
        {
            Description = testParam.Description;
            Description_IDS = testParam.Description_IDS;
            AdmittedVal = new AdmittedValues();
            AdmittedVal.Max_Length_String = testParam.Good_Value.Max_Length_String;
            AdmittedVal.Max_Range = testParam.Good_Value.Max_Range;
            AdmittedVal.Min_Range = testParam.Good_Value.Min_Range;
            AdmittedVal.CollectionValue = testParam.Good_Value.CollectionValue;

            // The enum-to-enum cast maps members by numeric value, not by name.
            ParameterType = (ParameterType)testParam.TypeParam;
            Unit = testParam.Unit;
            TestParameterType = testParameterType;
        }
        public override string GetValueToDisplay()
        {
            // Fills Value with the default as a side effect, so displaying an unset parameter also
            // sets it.
            if (Value == null)
                Value = GetDefaultValue();
            switch (ParameterType)
            {
                case ParameterType.Integer:
                    return Value.ToString();
                case ParameterType.MenuStepped:
                    foreach (Object par in AdmittedVal.CollectionValue)
                    {
                        cItemList val = par as cItemList;
                        if (val == null) continue;
                        // Matches by string form, so a byte Value of 3 matches an item whose Value
                        // is the int 3. Returns null when no item matches or the type is neither
                        // Integer nor MenuStepped.
                        if (val.Value.ToString().Equals(Value.ToString()))
                            return val.Description;
                    }
                    break;
            }
            return null;
        }
        public override void SetValue(object obj)
        {
            // Only string input is handled; anything else leaves Value unchanged.
            String val = obj as String;
            if (val == null) return;
            switch (ParameterType)
            {
                case ParameterType.Integer:
                    // Int32.Parse throws on non-numeric text. In an unchecked context the byte
                    // cast keeps the low eight bits, so "300" stores 44.
                    Value = (byte)Int32.Parse(val);
                    break;
                case ParameterType.MenuStepped:
                    foreach (Object par in AdmittedVal.CollectionValue)
                    {
                        cItemList val2 = par as cItemList;
                        if(val2==null)continue;
                        if (val2.Description.Equals(val))
                        {
                            Value = (byte)Int32.Parse(val2.Value.ToString());
                            // This break leaves only the foreach. When no description matches,
                            // Value keeps its previous content.
                            break;
                        }
                        
                    }
                    break;
            }
        }
        public override object GetDefaultValue()
        {
            switch(ParameterType)
            {
                case ParameterType.Integer:
                    // The minimum of the admitted range serves as the Integer default.
                    return (Byte)AdmittedVal.Min_Range;
                case ParameterType.MenuStepped:
                    object par = AdmittedVal.CollectionValue[0];
                    if (par != null)
                    {
                        cItemList val = par as cItemList;
                        if (val != null)
                        {
                            // The first menu item's value, narrowed to a byte, becomes the
                            // MenuStepped default; other parameter types get null.
                            return (Byte)(int)val.Value;
                        }
                    }
                    break;
            }
            return null;
        }
        public ModbusTestParameterType TestParameterType { get; set; }
        public int Fixed { get; set; }
        public int OperationStartBit { get; set; }
        public int OperationStopBit { get; set; }
        public int OperationIDResValue { get; set; }
        public int OperationIDResNameBase { get; set; }
        public int OperationUnit { get; set; }
        public double OperationMultiplier { get; set; }
        public int WritingMinRange { get; set; }
        public int WritingMaxRange { get; set; }
        public string Unit { get; set; }
    }

    /// <summary>
    /// Tags which of the two data-2 bytes a parameter represents. It is the key that
    /// GetParameterFromType and AddNewParameter match on.
    /// </summary>
    public enum ModbusTestParameterType
    {
        Msb,
        Lsb
    }
}
