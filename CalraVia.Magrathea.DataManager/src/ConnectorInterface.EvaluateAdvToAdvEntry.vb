' Guards device evaluation behind a busy check before delegating to ACTEvaluateDeviceAdvToAdvConf.
Partial Public Class ConnectorInterface


#Region "Global Variables"
#End Region

    Public Function EvaluateDeviceAdvToAdvConf(ByVal BTDeviceIn As CyneVex.BTDevice, ByRef BTDeviceOut As CyneVex.BTDevice) As enEvaluateDeviceAdvToAdvConf
        ' While lcBusy is set, returns enBusy immediately, leaving BTDeviceOut untouched.
        If lcBusy Then Return enEvaluateDeviceAdvToAdvConf.enBusy
        Return ACTEvaluateDeviceAdvToAdvConf(BTDeviceIn, BTDeviceOut)
    End Function


End Class
