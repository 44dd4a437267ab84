/*
 * Declares the contracts and value types for an installation model. The interfaces expose listing
 * operations on buses, rooms, boxes, catalogues, collections and systems, and only the
 * installation interface adds or deletes devices. The enums give numeric codes for system types,
 * configuration modes and types, statuses, room types and visibility, and four flag enums decode
 * per-system diagnostic status words. Two serializable structs carry a model-object record and a
 * slot with its key object. No member here has a body, so the file imposes no call order or shared
 * state.
 */
using System;

namespace CyneVex
{
    #region Interfaces

    public interface IBaseInstallation
    {
        /// <summary>
        /// Devices are added as objects but deleted by a string, so an implementer must map that
        /// string back to a stored device.
        /// </summary>
        void AddDevice(CyneVex.ABaseDevice device);
        void DeleteDevice(string device);
        void ListDevice();
        void ListBus();
        void ListRoom();
        void ListBox();
    }

    public interface IBaseBus
    {
        void ListDevice();
    }

    public interface IBaseRoom
    {
        void ListKeyObject();
        void ListDevice();
    }

    public interface IBaseBox
    {
        void ListDevice();
    }

    public interface IBaseCatalogue
    {
        void ListDevice();
    }

    public interface IBaseCollection
    {
        void ListKeyObject();
    }

    public interface IBaseSystem
    {
        void ListDevice();
    }

    #endregion

    #region Enumerators

    public enum SpecialFunction { LuxSetting = 1, RoutingMap = 2, PPTSce = 3 };
    public enum SystemTypeEnum
    {
        /// <summary>
        /// Values run consecutively from 1 to 20, so any int outside that range cast to this type
        /// has no name.
        /// </summary>
        AUTOM = 1, TERMO = 2, AI = 3, VCT = 4, SOUND_DIFF = 5, AUX = 6, POWER_CTRL = 7, ACCESS_CTRL = 8, VCT_8 = 9,
        INTERF_AUTOM_L3 = 10, INTERF_AUTOM_L4 = 11, INTERF_AI_L3 = 12, INTERF_MM_L2 = 13, INTERF_MM_L3 = 14, INTERF_VCT_8_L2 = 15,
        INTERF_VCT_8_L3 = 16, TEL = 17, LIGHT_M = 18, VCT_IP = 19, ENERGY_CTRL = 20
    };
    public enum ConfigModeEnum
    {
        /// <summary>
        /// Several names share one number, so Enum.Parse accepts any alias, but ToString on 0, 1 or
        /// 2 may return any alias with that value; compare values, not strings.
        /// </summary>
        PhyConf = 0, VirtConf = 1, AdvConf = 2,
        // names of the same modes in other pieces
        StandAlone = PhyConf, Virtualised = VirtConf, enConfMode_Advanced = AdvConf, Advanced = AdvConf, Adv = AdvConf, AdvanceD = AdvConf,
        /// <summary>
        /// PresetConfig_AMB_AUT (8) and PresetConfig_ZONE_T (9) are the only values above 2 and
        /// have no aliases.
        /// </summary>
        HiddenD = PhyConf, MixedD = VirtConf, SmartInstall = PhyConf, CompleteSmartInstall = VirtConf, PartialSmartInstall = AdvConf, PresetConfig_AMB_AUT = 8, PresetConfig_ZONE_T = 9,
        // names of the GUI parts: no configuration to send (physical) and configuration by address (virtual)
        None = PhyConf, NONE = PhyConf, PHYSICAL = PhyConf, AID = VirtConf
    };
    /// <summary>
    /// The PresetConfig names here are 7 and 8, one lower than in ConfigModeEnum, so casting the
    /// number across keeps no name: ConfigTypeEnum 8 (PresetConfig_ZONE_T) cast to ConfigModeEnum
    /// gives PresetConfig_AMB_AUT.
    /// </summary>
    public enum ConfigTypeEnum { CollectionConf = 1, PunctualAddrConf = 2, GroupConf = 3, ModeConf = 4, Filter = 5, AutomaticAddressing = 6, PresetConfig_AMB_AUT = 7, PresetConfig_ZONE_T = 8 };
    /// <summary>
    /// These status enums all start at 1, so a zero-initialised field holds 0, which matches no
    /// member and fails Enum.IsDefined.
    /// </summary>
    public enum ConfStatus { Configured = 1, Not_Configured = 2, Uknown = 3 };
    public enum GeneralStatus { Ok = 1, Warning = 2, Error = 3, Uknown = 4 };
    public enum ScanStatus { Found = 1, Not_Found = 2, Uknown = 3 };
    public enum SendStaus { Send = 1, Not_Send = 2, Uknown = 3 };
    public enum SystemModObjEnum
    {
        /// <summary>
        /// Codes have gaps (10 to 14, 16, 19), so casting such a number gives an unnamed value.
        /// </summary>
        LIGHTING_AUTOMATION = 1, ENERGY_SAVING = 2, THERMOREGULATION = 3, ALARM = 4, SIGNALING_SYSTEM = 5,
        VIDEO_DOOR_ENTRY_SYSTEM = 6, ACCESS_CONTROL = 7, MULTIMEDIA_DISTRIBUTION = 8, AUXILIARY = 9, INTEGRATION_FUNCTIONS = 15,
        ENERGY_MANAGEMENT_FUNCTIONS = 17, GENERAL_FUNCTIONS = 18, VIRTUAL_CONFIGURATION_FUNCTION = 20, SOFTWARE_CHARACTERISTICS = 21
    };
    /// <summary>
    /// NULL is an alias of UNDEFINED (-1), while the default value 0 is ALL.
    /// </summary>
    public enum VisibilityTypeEnum : int { UNDEFINED = -1, ALL = 0, NO_ONE = 1, EDC = 2, VDC = 3, NULL = UNDEFINED };
    public enum RoomTypeEnum
    {
        Kitchen = 1, Living_room = 2, Bathroom = 3, Bath_service = 4, Service_room = 5,
        Disengagement = 6, Reading_room = 7, Double_Bedroom = 8, Booth_wardrobe = 9, Bedroom = 10, 
        Stairs = 11, Balcony = 12, Box = 13, Winery = 14, Garret = 15, Tavern = 16, Technical_room = 17,
        Outside = 18, Apartament = 19, Conference_Hall = 20, Office = 21, Open_space = 22, Entrance = 23,
        Bathroom_blind = 24, Living_room_corner = 25, Launderette = 26
    }

    /* BITFIELD E/P/A MONITOR SWL3
     * 
     * gateway
     * 
     */
    [Flags]
    public enum Gateway_BitMask_A : int
    {
        /// <summary>
        /// Each member is one power of two, so a status word is decoded by masking: 33792 is
        /// Normal_state (32768) plus Problems_SCS (1024), and (value &amp; Problems_SCS) != 0 tests
        /// that bit. If any set bit has no name, such as 1 or 64, ToString returns the plain number
        /// instead of names.
        /// </summary>
        New_configuration                               = 2097152,
        Problems_extra_configuration                    = 1048576,
        Maintenance_state                               = 524288,
        Modernization_state                             = 262144,
        Configuration_state_with_IP_of_default          = 131072,
        Configuration_state                             = 65536,
        Normal_state                                    = 32768,
        Problems_E2                                     = 2048,
        Problems_SCS                                    = 1024,
        Problems_TIME                                   = 512,
        Device_disable                                  = 32,
        Basic_virtual_configuration                     = 16,
        System_error                                    = 8,
        Configuration_error                             = 4,
        Hardware_error                                  = 2,
    }


    /* 
     * automation
     * 
     */
    [Flags]
    public enum Automation_BitMask_A : int
    {
        /// <summary>
        /// The low bits 1, 2, 4, 8 and 32 have the same names in all four bitmask enums (1 is
        /// absent from the gateway one), so they can be tested alike for any system.
        /// </summary>
        device_disable              = 32,
        system_error                = 8,
        configuration_error         = 4,
        hardware_error              = 2,
        device_busy                 = 1
    }


    /* 
     * termoregulation
     * 
     */
    [Flags]
    public enum Thermo_BitMask_A : int
    {
        /// <summary>
        /// Higher bits differ between enums: 256 is actuator_not_answering here but debug_mode in
        /// Energy_BitMask_A, so a raw word must be cast to the enum of the system that produced it.
        /// </summary>
        memory_module_locked        = 2097152,
        error_internal_e2           = 1048576,
        gateway_dali                = 524288,
        load_missing                = 262144,
        probe_error                 = 131072,
        probe_not_answering         = 65536,
        clock_error                 = 32768,
        low_battery                 = 16384,
        central_unit_not_answering  = 8192,
        pump_not_answering          = 4096,
        r_w_error_internal_eeprom   = 2048,
        temperature_out_of_range    = 1024,
        slave_not_answering         = 512,
        actuator_not_answering      = 256,
        device_disable              = 32,
        system_error                = 8,
        configuration_error         = 4,
        hardware_error              = 2,
        device_busy                 = 1
    }

    /* 
     * energy management
     * 
     */
    [Flags]
    public enum Energy_BitMask_A : int
    {
        /// <summary>
        /// The highest bit, 8388608 (2^23), still fits in the signed int base type.
        /// </summary>
        Clock_not_set               = 8388608,
        spi_error                   = 4194304,
        wrong_installation          = 2097152,
        protection_mode             = 1048576,
        voltage_failure             = 524288,
        load_failure                = 262144,
        internal_e2p_failure        = 131072,
        missed_ack_e2p              = 65536,
        debug_mode                  = 256,
        device_disable              = 32,
        system_error                = 8,
        configuration_error         = 4,
        hardware_error              = 2,
        device_busy                 = 1
    }

    #endregion

    #region Struct

    // LOAD CTRL

    [Serializable]
    public struct ObjectModel { public int ModObj; public string System; public bool MainSystem; }

    // CONF 1.0
    [Serializable]
    public struct KeyO { public int Slot; public String Status; public KeyObject Key_Object; }

    #endregion
}
