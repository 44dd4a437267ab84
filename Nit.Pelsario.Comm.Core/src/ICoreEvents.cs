/*
 * Declares the IDispatch event interface a COM client implements to be told of received and sent
 * messages, errors, the end of blocked-message sending, and send progress.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Core
{
    [Guid("3769316F-0C8A-44f1-B33B-8673FF3EF057")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ICoreEvents
    {
        [DispId(1)]
        void OnDataReceived(Object messageReceived);
        [DispId(2)]
        void OnDataSended(Object messageSended);
        [DispId(3)]
        void OnError(Core.Error error);
        [DispId(4)]
        void OnBlockedMessagesEndSending(bool sending);
        /// <summary>
        /// IDispatch callers invoke members by DispId, so changing 16 breaks existing event sinks.
        /// </summary>
        [DispId(16)]
        void OnProgressStepsSending(int actualStep,int totalSteps);
    }
}
