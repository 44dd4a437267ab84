/*
 * Declares two late-bound COM dispatch interfaces, each with a single callback at dispatch id 1
 * that hands a client device data, a validation outcome and an error text.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.UpdateLib
{
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch),
    Guid("b40b7136-6f91-4600-a134-c9c40623af34")]
    public interface IDeviceInformationExtraEvents
    {
        /// <summary>
        /// Late-bound callers reach this method by dispatch id 1, not by its name.
        /// </summary>
        [DispId(1)]
        void OnDeviceInformationExtraResult(DevInfoExtraData DevInfoExtra, ValidationExtraResult ValidationExtraResult, String ErrorCause);
    }

    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch),
    Guid("AE04C563-B91B-483d-BBCC-A2071742625B")]
    public interface IDeviceInformationEvents
    {
        [DispId(1)]
        void OnDeviceInformationResult(DevInfoData DevInfo, ValidationResult ValidationResult, String ErrorCause);
    }
}
