namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>
    /// Operations that the protocol manager runs. The host (GUIDirector) and the wizard name
    /// some of them differently: those names share one value (the wizard's DownloadConfiguration reads the
    /// configuration of the device, which the host calls an upload).
    /// </summary>
    public enum OperationType
    {
        None = 0,
        GetInfo,
        SetDateTime,
        UpdateFirmware,
        FirmwareUpdateBM,
        FirmwareUpdateWM,
        DownloadConfiguration,
        DownloadExtraConfiguration,
        SetResources,
        ResetResources,
        GetAllParams,
        WriteMultiDeviceInfo,
        MONITORSTART,
        MONITORSTOP,
        CLOSE_COMM_SESSION,
        SENDMESSAGE,
        LOADDEFAULTSETTINGS,
        FAVORITE,
        GETPARSEDATAFORGRAPHICCONTROL,
        DEVICE_LOGGING,
        SEND_WRITEABLE_PARAMS,
        GET_WRITEABLE_PARAMS,
        GET_KNOWNINFO,
        GET_KNOWNINFO_INITIAL,
        BOARD_LIST_DETECTION,
        ANALYZE,
        GET_PROSET_PARAMS,

        FirmwareUpdate = UpdateFirmware,
        Upload = DownloadConfiguration,
        Download = DownloadExtraConfiguration,
        OP_UPLOAD = Upload,
        OP_DOWNLOAD = Download,
        OP_FWUPD = WriteMultiDeviceInfo,
        OP_DEVINFO = GetInfo,
        OP_KEYOCONFIG = GetAllParams,
        OP_START_MONITORING = MONITORSTART,
        OP_STOP_MONITORING = MONITORSTOP,
        CloseConnection = CLOSE_COMM_SESSION,
        OP_TEST = SENDMESSAGE,
        OP_PRINT_PARAMETERS = LOADDEFAULTSETTINGS,
        OP_BM_SET_VISIBLE_NODES = FAVORITE,
        OP_GET_DATA_FOR_CONTROLS = GETPARSEDATAFORGRAPHICCONTROL,
        OP_ACTIVATE_LOGGING = DEVICE_LOGGING,
        OP_BM_SET_PARAMETERS = SEND_WRITEABLE_PARAMS,
        OP_BM_GET_PARAMETERS = GET_WRITEABLE_PARAMS
    }
}
