/*
 * Checks the VC3Util helpers: configuration and error codes loaded from the files shipped beside
 * the test assembly, JSON serialization of VC3 objects, address computation from lists of BTKConf
 * configurators, and bitmask conversion for each system. The static constructor must run before
 * VC3Properties and JSonErrorCodes are first used, because their files are found through the
 * working folder.
 */
using System;
using System.Collections.Generic;
using CalraVia.VC3Util.Command.Util;
using CalraVia.VC3Util.Configuration;
using CalraVia.VC3Util.JSon;
using CalraVia.VC3Util.Misc;
using CyneVex;
using Xunit;

namespace CalraVia.VC3Util.Tests
{
    public class VC3UtilTests
    {
        /// <summary>
        /// A static constructor runs once, before the first test of the class, so every test reads
        /// from the same folder.
        /// </summary>
        static VC3UtilTests()
        {
            // The configuration files are read from the working folder, as the program ships them.
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
        }

        [Fact]
        public void ConfigurationAndErrorCodesLoadFromTheShippedFiles()
        {
            VC3Properties props = VC3Properties.Instance;
            // A key can be given as one constant or as a name and a section; both forms reach the
            // same value.
            Assert.Equal("MHCatalogue.db", props.GetProperty(VC3PropKeys.Db.DOMCatalogName));
            Assert.Equal("MHCatalogue.db", props.GetProperty("DOMCatalogName", "db"));
            Assert.False(props.GetPropertyAsBool(VC3PropKeys.Test.IsActive));
            Assert.Equal(3, props.GetPropertyAsInt(VC3PropKeys.Retry.LastCommand));
            // The code comes back as four digits with leading zeros.
            Assert.Equal("0002", JSonErrorCodes.Instance.GetErrorCode(2));
            Assert.Equal("Timeout expired", JSonErrorCodes.Instance.GetErrorValue(2));
            // A missing key throws a plain Exception that names the key.
            Exception missing = Assert.Throws<Exception>(() => props.GetProperty("db_Nothing"));
            Assert.Equal("Key not found db_Nothing", missing.Message);
        }

        /// <summary>
        /// Param has only a getter over a private field; the test relies on DeserializeParams to
        /// fill it.
        /// </summary>
        private class Holder
        {
            private Dictionary<string, string> _param;
            public Dictionary<string, string> Param { get { return _param; } }
        }

        [Fact]
        public void JsonObjectsRoundTripThroughTheUtility()
        {
            JSonUtil util = new JSonUtil();
            JSonVC3Object sent = new JSonVC3Object(null, 1, JSonValues.EndExecute) { Operation = JSonValues.OpConnect };
            string json = util.SerializeParams(sent);

            // The JSON of a JSonVC3Object, read into a different type, yields its fields as string
            // entries keyed by name.
            Holder holder = (Holder)util.DeserializeParams(new Holder(), json);
            Assert.Equal(JSonValues.NoID, holder.Param["ID_RT_Device"]);
            Assert.Equal(JSonValues.OpConnect, holder.Param["Operation"]);
            // ToString lists every field in a fixed order, empty for those that are unset, and the
            // id shows -1.
            Assert.Equal("Id=-1, Status=1, Action=, Operation=OpenSession, Desc=endExecute, ContextValue=, ContextCode=, Bitmask=, ZoneArea=, AID=", sent.ToString());
            // Reading the same JSON into a JSonVC3Object built with id "7" yields null.
            Assert.Null(util.DeserializeParams(new JSonVC3Object("7", 0), json));

            Dictionary<string, string> dict = util.DeserializeParams("{\"IP\":\"127.0.0.1\",\"PORT\":\"20000\"}");
            Assert.Equal("20000", dict["PORT"]);
        }

        private static BTKConf Conf(string name, string value, int index)
        {
            return new BTKConf { Name = name, ConfValue = value, Index = index };
        }

        [Fact]
        public void CommandUtilitiesComputeAddressesFromConfigurators()
        {
            // An AID of hex characters in either case is accepted; nine characters, or a non-hex
            // G, is refused.
            Assert.True(CmdUtility.isValidAID("00A1fF"));
            Assert.False(CmdUtility.isValidAID("123456789"));
            Assert.False(CmdUtility.isValidAID("12G4"));

            // A and PL share index 1, while A_R and PL_R sit at different indexes, 2 and 3.
            List<BTKConf> confs = new List<BTKConf>
            {
                Conf(AddrTypeConstants.AddrType, "2", 0),
                Conf(AddrTypeConstants.A, "3", 1), Conf(AddrTypeConstants.PL, "5", 1),
                Conf(AddrTypeConstants.A_R, "1", 2), Conf(AddrTypeConstants.PL_R, "4", 3),
            };
            int index;
            // The address type is the value of the AddrType configurator, "2".
            Assert.Equal(2, CmdUtility.getAddrType(confs, out index));
            // getAPL joins PL before A, giving 5 then 3, and reports their shared index.
            Assert.Equal("53", CmdUtility.getAPL(confs, out index));
            Assert.Equal(1, index);
            // For A_R and PL_R at different indexes, the result is null with index -1.
            Assert.Null(CmdUtility.getAPL_R(confs, out index));
            Assert.Equal(-1, index);
            // The list holds no G configurator.
            Assert.Null(CmdUtility.getG(confs, out index));
            Assert.Equal(3, CmdUtility.getIndex(AddrTypeConstants.PL_R, confs));

            // Splits "53" back into its parts: the first character is PL and the second is A.
            Dictionary<string, string> apl = CmdUtility.getAPLValues("53");
            Assert.Equal("3", apl[AddrTypeConstants.A]);
            Assert.Equal("5", apl[AddrTypeConstants.PL]);

            Assert.False(CmdUtility.isVisibleKConf(new BTKConf { Visible = false, Hidden = false }));
            Assert.True(CmdUtility.isVisibleKConf(new BTKConf { Visible = true, Hidden = false }));
        }

        [Fact]
        public void BitmaskIsInvertedAndMappedBySystem()
        {
            // Every bit set but "hardware error" (value 2): after inversion only that flag stays.
            string bitmask = "111111111111111111111101";
            // The second argument picks the enum family: -1, 2, 1 and 20 each give their own, and
            // 5 gives null.
            Assert.Equal(Gateway_BitMask_A.Hardware_error, BitmaskConverter.ConvertBitmask(bitmask, -1));
            Assert.Equal(Thermo_BitMask_A.hardware_error, BitmaskConverter.ConvertBitmask(bitmask, 2));
            Assert.Equal(Automation_BitMask_A.hardware_error, BitmaskConverter.ConvertBitmask(bitmask, 1));
            // Clearing the last two bits adds device_busy to hardware_error.
            Assert.Equal(Energy_BitMask_A.hardware_error | Energy_BitMask_A.device_busy,
                BitmaskConverter.ConvertBitmask("111111111111111111111100", 20));
            Assert.Null(BitmaskConverter.ConvertBitmask(bitmask, 5));
        }
    }
}
