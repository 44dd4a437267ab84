using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Nit.Pelsario.Comm.Command;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.CommandManager
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("A4C36A59-A246-4e31-97CA-A29715FD012C")]
    public class CommandController
    {
        /// <summary>
        /// Initialization of the messages to be supported
        /// </summary>
        /// <returns>Supported messages</returns>
        [ComVisible(false)]
        private static Dictionary<string, IMessage> Init()
        {
            //Used to initialize the command manager
            Dictionary<string, IMessage> initData = new Dictionary<string, IMessage>();
            //<-adding to the initialization; messages to be supported by the comm. patter
            Ack registerAck = new Ack();
            initData.Add(registerAck.ToString(), (IMessage)registerAck);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteAck registerExecuteAck = new ExecuteAck();
            initData.Add(registerExecuteAck.ToString(), (IMessage)registerExecuteAck);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteAckCont registerExecuteAckCont = new ExecuteAckCont();
            initData.Add(registerExecuteAckCont.ToString(), (IMessage)registerExecuteAckCont);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteNack registerExecuteNack = new ExecuteNack();
            initData.Add(registerExecuteNack.ToString(), (IMessage)registerExecuteNack);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteNackEx registerExecuteNackEx = new ExecuteNackEx(new byte());
            initData.Add(registerExecuteNackEx.ToString(), (IMessage)registerExecuteNackEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskAddress registerAskAddress = new AskAddress();
            initData.Add(registerAskAddress.ToString(), (IMessage)registerAskAddress);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseAddress registerResponseAddress = new ResponseAddress(new UInt16(), new byte());
            initData.Add(registerResponseAddress.ToString(), (IMessage)registerResponseAddress);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteAddress registerExecuteAddress = new ExecuteAddress(new UInt16(), new byte());
            initData.Add(registerExecuteAddress.ToString(), (IMessage)registerExecuteAddress);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskAudioTrack registerAskAudioTrack = new AskAudioTrack();
            initData.Add(registerAskAudioTrack.ToString(), (IMessage)registerAskAudioTrack);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseAudioTrack registerResponseAudioTrack = new ResponseAudioTrack((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseAudioTrack.ToString(), (IMessage)registerResponseAudioTrack);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteAudioTrack registerExecuteAudioTrack = new ExecuteAudioTrack((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteAudioTrack.ToString(), (IMessage)registerExecuteAudioTrack);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseAudioTrackEx registerResponseAudioTrackEx = new ResponseAudioTrackEx((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseAudioTrackEx.ToString(), (IMessage)registerResponseAudioTrackEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteAudioTrackEx registerExecuteAudioTrackEx = new ExecuteAudioTrackEx((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteAudioTrackEx.ToString(), (IMessage)registerExecuteAudioTrackEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskBuffer registerAskBuffer = new AskBuffer();
            initData.Add(registerAskBuffer.ToString(), (IMessage)registerAskBuffer);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseBuffer registerResponseBuffer = new ResponseBuffer(new UInt16());
            initData.Add(registerResponseBuffer.ToString(), (IMessage)registerResponseBuffer);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteBusy registerExecuteBusy = new ExecuteBusy();
            initData.Add(registerExecuteBusy.ToString(), (IMessage)registerExecuteBusy);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskBWIcon registerAskBWIcon = new AskBWIcon();
            initData.Add(registerAskBWIcon.ToString(), (IMessage)registerAskBWIcon);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseBWIcon registerResponseBWIcon = new ResponseBWIcon((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseBWIcon.ToString(), (IMessage)registerResponseBWIcon);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteBWIcon registerExecuteBWIcon = new ExecuteBWIcon((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteBWIcon.ToString(), (IMessage)registerExecuteBWIcon);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskBWIconBig registerAskBWIconBig = new AskBWIconBig();
            initData.Add(registerAskBWIconBig.ToString(), (IMessage)registerAskBWIconBig);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseBWIconBig registerResponseBWIconBig = new ResponseBWIconBig((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerResponseBWIconBig.ToString(), (IMessage)registerResponseBWIconBig);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteBWIconBig registerExecuteBWIconBig = new ExecuteBWIconBig((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerExecuteBWIconBig.ToString(), (IMessage)registerExecuteBWIconBig);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskColorIconRGB registerAskColorIconRGB = new AskColorIconRGB();
            initData.Add(registerAskColorIconRGB.ToString(), (IMessage)registerAskColorIconRGB);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseColorIconRGB registerResponseColorIconRGB = new ResponseColorIconRGB((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseColorIconRGB.ToString(), (IMessage)registerResponseColorIconRGB);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteColorIconRGB registerExecuteColorIconRGB = new ExecuteColorIconRGB((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteColorIconRGB.ToString(), (IMessage)registerExecuteColorIconRGB);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskColorIconRGBBig registerAskColorIconRGBBig = new AskColorIconRGBBig();
            initData.Add(registerAskColorIconRGBBig.ToString(), (IMessage)registerAskColorIconRGBBig);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseColorIconRGBBig registerResponseColorIconRGBBig = new ResponseColorIconRGBBig((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerResponseColorIconRGBBig.ToString(), (IMessage)registerResponseColorIconRGBBig);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteColorIconRGBBig registerExecuteColorIconRGBBig = new ExecuteColorIconRGBBig((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerExecuteColorIconRGBBig.ToString(), (IMessage)registerExecuteColorIconRGBBig);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskColorIconYCbCr422 registerAskColorIconYCbCr422 = new AskColorIconYCbCr422();
            initData.Add(registerAskColorIconYCbCr422.ToString(), (IMessage)registerAskColorIconYCbCr422);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskColorIconYCbCr422Ex registerAskColorIconYCbCr422Ex = new AskColorIconYCbCr422Ex((Int16)0);
            initData.Add(registerAskColorIconYCbCr422Ex.ToString(), (IMessage)registerAskColorIconYCbCr422Ex);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteColorIconYCbCr422BigEx registerExecuteColorIconYCbCr422BigEx = new ExecuteColorIconYCbCr422BigEx((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerExecuteColorIconYCbCr422BigEx.ToString(), (IMessage)registerExecuteColorIconYCbCr422BigEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseColorIconYCbCr422 registerResponseColorIconYCbCr422 = new ResponseColorIconYCbCr422((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseColorIconYCbCr422.ToString(), (IMessage)registerResponseColorIconYCbCr422);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteColorIconYCbCr422 registerExecuteColorIconYCbCr422 = new ExecuteColorIconYCbCr422((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteColorIconYCbCr422.ToString(), (IMessage)registerExecuteColorIconYCbCr422);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskColorIconYCbCr422Big registerAskColorIconYCbCr422Big = new AskColorIconYCbCr422Big();
            initData.Add(registerAskColorIconYCbCr422Big.ToString(), (IMessage)registerAskColorIconYCbCr422Big);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskColorIconYCbCr422BigEx registerAskColorIconYCbCr422BigEx = new AskColorIconYCbCr422BigEx((Int16)0);
            initData.Add(registerAskColorIconYCbCr422BigEx.ToString(), (IMessage)registerAskColorIconYCbCr422BigEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseColorIconYCbCr422Big registerResponseColorIconYCbCr422Big = new ResponseColorIconYCbCr422Big((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerResponseColorIconYCbCr422Big.ToString(), (IMessage)registerResponseColorIconYCbCr422Big);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteColorIconYCbCr422Big registerExecuteColorIconYCbCr422Big = new ExecuteColorIconYCbCr422Big((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerExecuteColorIconYCbCr422Big.ToString(), (IMessage)registerExecuteColorIconYCbCr422Big);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskConfigValues1To6 registerAskConfigValues1To6 = new AskConfigValues1To6();
            initData.Add(registerAskConfigValues1To6.ToString(), (IMessage)registerAskConfigValues1To6);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseConfigValues1To6 registerResponseConfigValues1To6 = new ResponseConfigValues1To6((byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseConfigValues1To6.ToString(), (IMessage)registerResponseConfigValues1To6);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseConfigValues1To6Ex registerResponseConfigValues1To6Ex = new ResponseConfigValues1To6Ex((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseConfigValues1To6Ex.ToString(), (IMessage)registerResponseConfigValues1To6Ex);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskConfigValues7To12 registerAskConfigValues7To12 = new AskConfigValues7To12();
            initData.Add(registerAskConfigValues7To12.ToString(), (IMessage)registerAskConfigValues7To12);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseConfigValues7To12 registerResponseConfigValues7To12 = new ResponseConfigValues7To12((byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseConfigValues7To12.ToString(), (IMessage)registerResponseConfigValues7To12);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseConfigValues7To12Ex registerResponseConfigValues7To12Ex = new ResponseConfigValues7To12Ex((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseConfigValues7To12Ex.ToString(), (IMessage)registerResponseConfigValues7To12Ex);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskDate registerAskDate = new AskDate();
            initData.Add(registerAskDate.ToString(), (IMessage)registerAskDate);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseDate registerResponseDate = new ResponseDate((byte)0, (byte)0, (UInt16)0);
            initData.Add(registerResponseDate.ToString(), (IMessage)registerResponseDate);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteDate registerExecuteDate = new ExecuteDate((byte)0, (byte)0, (UInt16)0);
            initData.Add(registerExecuteDate.ToString(), (IMessage)registerExecuteDate);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskDateFormat registerAskDateFormat = new AskDateFormat();
            initData.Add(registerAskDateFormat.ToString(), (IMessage)registerAskDateFormat);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseDateFormat registerResponseDateFormat = new ResponseDateFormat((byte)0);
            initData.Add(registerResponseDateFormat.ToString(), (IMessage)registerResponseDateFormat);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteDateFormat registerExecuteDateFormat = new ExecuteDateFormat((byte)0);
            initData.Add(registerExecuteDateFormat.ToString(), (IMessage)registerExecuteDateFormat);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskDefaultLanguage registerAskDefaultLanguage = new AskDefaultLanguage();
            initData.Add(registerAskDefaultLanguage.ToString(), (IMessage)registerAskDefaultLanguage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseDefaultLanguage registerResponseDefaultLanguage= new ResponseDefaultLanguage((byte)0);
            initData.Add(registerResponseDefaultLanguage.ToString(), (IMessage)registerResponseDefaultLanguage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteDefaultLanguage registerExecuteDefaultLanguage = new ExecuteDefaultLanguage((byte)0);
            initData.Add(registerExecuteDefaultLanguage.ToString(), (IMessage)registerExecuteDefaultLanguage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskDiagnostic registerAskDiagnostic = new AskDiagnostic();
            initData.Add(registerAskDiagnostic.ToString(), (IMessage)registerAskDiagnostic);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseDiagnostic registerResponseDiagnostic = new ResponseDiagnostic(null);
            initData.Add(registerResponseDiagnostic.ToString(), (IMessage)registerResponseDiagnostic);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseDiagnosticEx registerResponseDiagnosticEx = new ResponseDiagnosticEx((byte)0, null);
            initData.Add(registerResponseDiagnosticEx.ToString(), (IMessage)registerResponseDiagnosticEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteEndOfCfg registerExecuteEndOfCfg = new ExecuteEndOfCfg();
            initData.Add(registerExecuteEndOfCfg.ToString(), (IMessage)registerExecuteEndOfCfg);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteEndOfCfgEx registerExecuteEndOfCfgEx = new ExecuteEndOfCfgEx();
            initData.Add(registerExecuteEndOfCfgEx.ToString(), (IMessage)registerExecuteEndOfCfgEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteErase registerExecuteErase = new ExecuteErase();
            initData.Add(registerExecuteErase.ToString(), (IMessage)registerExecuteErase);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteEraseEx registerExecuteEraseEx = new ExecuteEraseEx((byte)0);
            initData.Add(registerExecuteEraseEx.ToString(), (IMessage)registerExecuteEraseEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteEraseExx registerExecuteEraseExx = new ExecuteEraseExx((byte)0, (UInt16)0);
            initData.Add(registerExecuteEraseExx.ToString(), (IMessage)registerExecuteEraseExx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskFontChar registerAskFontChar = new AskFontChar();
            initData.Add(registerAskFontChar.ToString(), (IMessage)registerAskFontChar);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseFontChar registerResponseFontChar = new ResponseFontChar((UInt16)0, (byte)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseFontChar.ToString(), (IMessage)registerResponseFontChar);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteFontChar registerExecuteFontChar = new ExecuteFontChar((UInt16)0, (byte)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteFontChar.ToString(), (IMessage)registerExecuteFontChar);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskFwVersion registerAskFwVersion = new AskFwVersion();
            initData.Add(registerAskFwVersion.ToString(), (IMessage)registerAskFwVersion);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseFwVersion registerResponseFwVersion = new ResponseFwVersion((byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseFwVersion.ToString(), (IMessage)registerResponseFwVersion);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseFwVersionEx registerResponseFwVersionEx = new ResponseFwVersionEx((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseFwVersionEx.ToString(), (IMessage)registerResponseFwVersionEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteGo2Cfg registerExecuteGo2Cfg = new ExecuteGo2Cfg();
            initData.Add(registerExecuteGo2Cfg.ToString(), (IMessage)registerExecuteGo2Cfg);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteGo2CfgEx registerExecuteGo2CfgEx = new ExecuteGo2CfgEx();
            initData.Add(registerExecuteGo2CfgEx.ToString(), (IMessage)registerExecuteGo2CfgEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteGo2FwUpdate registerExecuteGo2FwUpdate = new ExecuteGo2FwUpdate();
            initData.Add(registerExecuteGo2FwUpdate.ToString(), (IMessage)registerExecuteGo2FwUpdate);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskGrayIcon registerAskGrayIcon = new AskGrayIcon();
            initData.Add(registerAskGrayIcon.ToString(), (IMessage)registerAskGrayIcon);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseGrayIcon registerResponseGrayIcon = new ResponseGrayIcon((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseGrayIcon.ToString(), (IMessage)registerResponseGrayIcon);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteGrayIcon registerExecuteGrayIcon = new ExecuteGrayIcon((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteGrayIcon.ToString(), (IMessage)registerExecuteGrayIcon);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskGrayIconBig registerAskGrayIconBig = new AskGrayIconBig();
            initData.Add(registerAskGrayIconBig.ToString(), (IMessage)registerAskGrayIconBig);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseGrayIconBig registerResponseGrayIconBig = new ResponseGrayIconBig((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerResponseGrayIconBig.ToString(), (IMessage)registerResponseGrayIconBig);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteGrayIconBig registerExecuteGrayIconBig = new ExecuteGrayIconBig((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerExecuteGrayIconBig.ToString(), (IMessage)registerExecuteGrayIconBig);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskHwVersion registerAskHwVersion = new AskHwVersion();
            initData.Add(registerAskHwVersion.ToString(), (IMessage)registerAskHwVersion);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseHwVersion registerResponseHwVersion = new ResponseHwVersion((byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseHwVersion.ToString(), (IMessage)registerResponseHwVersion);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseHwVersionEx registerResponseHwVersionEx = new ResponseHwVersionEx((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseHwVersionEx.ToString(), (IMessage)registerResponseHwVersionEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskID registerAskID = new AskID();
            initData.Add(registerAskID.ToString(), (IMessage)registerAskID);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseID registerResponseID = new ResponseID(new UInt32());
            initData.Add(registerResponseID.ToString(), (IMessage)registerResponseID);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseIDEx registerResponseIDEx = new ResponseIDEx((byte)0, new UInt32());
            initData.Add(registerResponseIDEx.ToString(), (IMessage)registerResponseIDEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteID registerExecuteID = new ExecuteID(new UInt32());
            initData.Add(registerExecuteID.ToString(), (IMessage)registerExecuteID);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteIDEx registerExecuteIDEx = new ExecuteIDEx((byte)0, new UInt32());
            initData.Add(registerExecuteIDEx.ToString(), (IMessage)registerExecuteIDEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskIsMasterClock registerAskIsMasterClock = new AskIsMasterClock();
            initData.Add(registerAskIsMasterClock.ToString(), (IMessage)registerAskIsMasterClock);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseIsMasterClock registerResponseIsMasterClock = new ResponseIsMasterClock(new byte());
            initData.Add(registerResponseIsMasterClock.ToString(), (IMessage)registerResponseIsMasterClock);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteIsMasterClock registerExecuteIsMasterClock = new ExecuteIsMasterClock(new byte());
            initData.Add(registerExecuteIsMasterClock.ToString(), (IMessage)registerExecuteIsMasterClock);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskKeyObject registerAskKeyObject = new AskKeyObject();
            initData.Add(registerAskKeyObject.ToString(), (IMessage)registerAskKeyObject);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskKeyObjectEx registerAskKeyObjectEx = new AskKeyObjectEx((byte)0);
            initData.Add(registerAskKeyObjectEx.ToString(), (IMessage)registerAskKeyObjectEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseKeyObject registerResponseKeyObject = new ResponseKeyObject((byte)0, (UInt16)0);
            initData.Add(registerResponseKeyObject.ToString(), (IMessage)registerResponseKeyObject);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseKeyObjectEx registerResponseKeyObjectEx = new ResponseKeyObjectEx((byte)0, (byte)0, (byte)0, (UInt16)0);
            initData.Add(registerResponseKeyObjectEx.ToString(), (IMessage)registerResponseKeyObjectEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteKeyObject registerExecuteKeyObject = new ExecuteKeyObject((byte)0, (UInt16)0);
            initData.Add(registerExecuteKeyObject.ToString(), (IMessage)registerExecuteKeyObject);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteKeyObjectEx registerExecuteKeyObjectEx = new ExecuteKeyObjectEx((byte)0, (byte)0, (byte)0, (UInt16)0);
            initData.Add(registerExecuteKeyObjectEx.ToString(), (IMessage)registerExecuteKeyObjectEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskKeyPar registerAskKeyPar = new AskKeyPar();
            initData.Add(registerAskKeyPar.ToString(), (IMessage)registerAskKeyPar);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskKeyParEx registerAskKeyParEx = new AskKeyParEx((byte)0, (byte)0);
            initData.Add(registerAskKeyParEx.ToString(), (IMessage)registerAskKeyParEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseKeyPar registerResponseKeyPar = new ResponseKeyPar((byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseKeyPar.ToString(), (IMessage)registerResponseKeyPar);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseKeyParEx registerResponseKeyParEx = new ResponseKeyParEx((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseKeyParEx.ToString(), (IMessage)registerResponseKeyParEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteKeyPar registerExecuteKeyPar = new ExecuteKeyPar((byte)0, (byte)0, (byte)0);
            initData.Add(registerExecuteKeyPar.ToString(), (IMessage)registerExecuteKeyPar);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteKeyParEx registerExecuteKeyParEx = new ExecuteKeyParEx((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerExecuteKeyParEx.ToString(), (IMessage)registerExecuteKeyParEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskLangAudioTrack registerAskLangAudioTrack = new AskLangAudioTrack();
            initData.Add(registerAskLangAudioTrack.ToString(), (IMessage)registerAskLangAudioTrack);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseLangAudioTrack registerResponseLangAudioTrack = new ResponseLangAudioTrack((UInt16)0, (byte)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseLangAudioTrack.ToString(), (IMessage)registerResponseLangAudioTrack);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteLangAudioTrack registerExecuteLangAudioTrack = new ExecuteLangAudioTrack((UInt16)0, (byte)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteLangAudioTrack.ToString(), (IMessage)registerExecuteLangAudioTrack);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskLanguage registerAskLanguage = new AskLanguage();
            initData.Add(registerAskLanguage.ToString(), (IMessage)registerAskLanguage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseLanguage registerResponseLanguage = new ResponseLanguage((byte)0);
            initData.Add(registerResponseLanguage.ToString(), (IMessage)registerResponseLanguage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteLanguage registerExecuteLanguage = new ExecuteLanguage((byte)0);
            initData.Add(registerExecuteLanguage.ToString(), (IMessage)registerExecuteLanguage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskLingGroup registerAskLingGroup = new AskLingGroup();
            initData.Add(registerAskLingGroup.ToString(), (IMessage)registerAskLingGroup);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseLingGroup registerResponseLingGroup = new ResponseLingGroup((byte)0, (byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseLingGroup.ToString(), (IMessage)registerResponseLingGroup);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteLingGroup registerExecuteLingGroup = new ExecuteLingGroup((byte)0, (byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerExecuteLingGroup.ToString(), (IMessage)registerExecuteLingGroup);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskMenuVoice registerAskMenuVoice = new AskMenuVoice();
            initData.Add(registerAskMenuVoice.ToString(), (IMessage)registerAskMenuVoice);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseMenuVoice registerResponseMenuVoice = new ResponseMenuVoice((byte)0, (byte)0, (UInt16)0, (UInt32)0, (UInt16)0, (UInt16)0);
            initData.Add(registerResponseMenuVoice.ToString(), (IMessage)registerResponseMenuVoice);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteMenuVoice registerExecuteMenuVoice = new ExecuteMenuVoice((byte)0, (byte)0, (UInt16)0, (UInt32)0, (UInt16)0, (UInt16)0);
            initData.Add(registerExecuteMenuVoice.ToString(), (IMessage)registerExecuteMenuVoice);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskObjectModel registerAskObjectModel = new AskObjectModel();
            initData.Add(registerAskObjectModel.ToString(), (IMessage)registerAskObjectModel);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseObjectModel registerResponseObjectModel = new ResponseObjectModel((UInt16)0, (byte)0);
            initData.Add(registerResponseObjectModel.ToString(), (IMessage)registerResponseObjectModel);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseObjectModelEx registerResponseObjectModelEx = new ResponseObjectModelEx((byte)0, (UInt16)0, (byte)0);
            initData.Add(registerResponseObjectModelEx.ToString(), (IMessage)registerResponseObjectModelEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteObjectModel registerExecuteObjectModel = new ExecuteObjectModel((UInt16)0, (byte)0);
            initData.Add(registerExecuteObjectModel.ToString(), (IMessage)registerExecuteObjectModel);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteObjectModelEx registerExecuteObjectModelEx = new ExecuteObjectModelEx((byte)0, (UInt16)0, (byte)0);
            initData.Add(registerExecuteObjectModelEx.ToString(), (IMessage)registerExecuteObjectModelEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteReboot registerExecuteReboot = new ExecuteReboot();
            initData.Add(registerExecuteReboot.ToString(), (IMessage)registerExecuteReboot);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteReset2Default registerExecuteReset2Default = new ExecuteReset2Default();
            initData.Add(registerExecuteReset2Default.ToString(), (IMessage)registerExecuteReset2Default);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteReset2DefaultEx registerExecuteReset2DefaultEx = new ExecuteReset2DefaultEx();
            initData.Add(registerExecuteReset2DefaultEx.ToString(), (IMessage)registerExecuteReset2DefaultEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteResetKO2Default registerExecuteResetKO2Default = new ExecuteResetKO2Default();
            initData.Add(registerExecuteResetKO2Default.ToString(), (IMessage)registerExecuteResetKO2Default);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteResetLanguage2Default registerExecuteResetLanguage2Default = new ExecuteResetLanguage2Default();
            initData.Add(registerExecuteResetLanguage2Default.ToString(), (IMessage)registerExecuteResetLanguage2Default);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskScsProcVersion registerAskScsProcVersion = new AskScsProcVersion();
            initData.Add(registerAskScsProcVersion.ToString(), (IMessage)registerAskScsProcVersion);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseScsProcVersion registerResponseScsProcVersion = new ResponseScsProcVersion((byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseScsProcVersion.ToString(), (IMessage)registerResponseScsProcVersion);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseScsProcVersionEx registerResponseScsProcVersionEx = new ResponseScsProcVersionEx((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseScsProcVersionEx.ToString(), (IMessage)registerResponseScsProcVersionEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskSkin registerAskSkin = new AskSkin();
            initData.Add(registerAskSkin.ToString(), (IMessage)registerAskSkin);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseSkin registerResponseSkin = new ResponseSkin((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseSkin.ToString(), (IMessage)registerResponseSkin);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteSkin registerExecuteSkin = new ExecuteSkin((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerExecuteSkin.ToString(), (IMessage)registerExecuteSkin);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseSkinEx registerResponseSkinEx = new ResponseSkinEx((byte)0, (byte)0, (byte)0, (byte)0, (UInt32)0, (UInt32)0);
            initData.Add(registerResponseSkinEx.ToString(), (IMessage)registerResponseSkinEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteSkinEx registerExecuteSkinEx = new ExecuteSkinEx((byte)0, (byte)0, (byte)0, (byte)0, (UInt32)0, (UInt32)0);
            initData.Add(registerExecuteSkinEx.ToString(), (IMessage)registerExecuteSkinEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskState registerAskState = new AskState();
            initData.Add(registerAskState.ToString(), (IMessage)registerAskState);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseState registerResponseState = new ResponseState((byte)0);
            initData.Add(registerResponseState.ToString(), (IMessage)registerResponseState);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteState registerExecuteState = new ExecuteState((byte)0);
            initData.Add(registerExecuteState.ToString(), (IMessage)registerExecuteState);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskTextualMessage registerAskTextualMessage = new AskTextualMessage();
            initData.Add(registerAskTextualMessage.ToString(), (IMessage)registerAskTextualMessage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskTextualMessageEx registerAskTextualMessageEx = new AskTextualMessageEx((Int16)0);
            initData.Add(registerAskTextualMessageEx.ToString(), (IMessage)registerAskTextualMessageEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseTextualMessage registerResponseTextualMessage = new ResponseTextualMessage((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseTextualMessage.ToString(), (IMessage)registerResponseTextualMessage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseTextualMessageEx registerResponseTextualMessageEx = new ResponseTextualMessageEx((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerResponseTextualMessageEx.ToString(), (IMessage)registerResponseTextualMessageEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteTextualMessage registerExecuteTextualMessage = new ExecuteTextualMessage((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteTextualMessage.ToString(), (IMessage)registerExecuteTextualMessage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteTextualMessageEx registerExecuteTextualMessageEx = new ExecuteTextualMessageEx((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerExecuteTextualMessageEx.ToString(), (IMessage)registerExecuteTextualMessageEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskTime registerAskTime = new AskTime();
            initData.Add(registerAskTime.ToString(), (IMessage)registerAskTime);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseTime registerResponseTime = new ResponseTime((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseTime.ToString(), (IMessage)registerResponseTime);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteTime registerExecuteTime = new ExecuteTime((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerExecuteTime.ToString(), (IMessage)registerExecuteTime);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteTryConnection registerExecuteTryConnection = new ExecuteTryConnection();
            initData.Add(registerExecuteTryConnection.ToString(), (IMessage)registerExecuteTryConnection);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskUsedFontDimension registerAskUsedFontDimension = new AskUsedFontDimension();
            initData.Add(registerAskUsedFontDimension.ToString(), (IMessage)registerAskUsedFontDimension);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseUsedFontDimension registerResponseUsedFontDimension = new ResponseUsedFontDimension((byte)0);
            initData.Add(registerResponseUsedFontDimension.ToString(), (IMessage)registerResponseUsedFontDimension);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteUsedFontDimension registerExecuteUsedFontDimension = new ExecuteUsedFontDimension((byte)0);
            initData.Add(registerExecuteUsedFontDimension.ToString(), (IMessage)registerExecuteUsedFontDimension);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            Message registerMessage = new Message();
            initData.Add(registerMessage.ToString(), (IMessage)registerMessage);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskAllOtherFirmware registerAskAllOtherFirmware = new AskAllOtherFirmware();
            initData.Add(registerAskAllOtherFirmware.ToString(), (IMessage)registerAskAllOtherFirmware);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskOtherFirmware registerAskOtherFirmware = new AskOtherFirmware((byte)0);
            initData.Add(registerAskOtherFirmware.ToString(), (IMessage)registerAskOtherFirmware);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseOtherFirmware registerResponseOtherFirmware = new ResponseOtherFirmware((byte)0, (byte)0, (byte)0, (byte)0);
            initData.Add(registerResponseOtherFirmware.ToString(), (IMessage)registerResponseOtherFirmware);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteOtherFirmware registerExecuteOtherFirmware = new ExecuteOtherFirmware((byte)0, (byte)0, (byte)0, (byte)0, (UInt32)0, null);
            initData.Add(registerExecuteOtherFirmware.ToString(), (IMessage)registerExecuteOtherFirmware);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskExtMenuVoice registerAskExtMenuVoice = new AskExtMenuVoice();
            initData.Add(registerAskExtMenuVoice.ToString(), (IMessage)registerAskExtMenuVoice);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskExtMenuVoiceEx registerAskExtMenuVoiceEx = new AskExtMenuVoiceEx((byte)0, (byte)0);
            initData.Add(registerAskExtMenuVoiceEx.ToString(), (IMessage)registerAskExtMenuVoiceEx);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseExtMenuVoice registerResponseExtMenuVoice = new ResponseExtMenuVoice((byte)0, (UInt16)0, (UInt16)0, (Double)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (byte)0);
            initData.Add(registerResponseExtMenuVoice.ToString(), (IMessage)registerResponseExtMenuVoice);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteExtMenuVoice registerExecuteExtMenuVoice = new ExecuteExtMenuVoice((byte)0, (UInt16)0, (UInt16)0, (Double)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (UInt16)0, (byte)0);
            initData.Add(registerExecuteExtMenuVoice.ToString(), (IMessage)registerExecuteExtMenuVoice);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            AskRightToLeftLanguages registerAskRightToLeftLanguages = new AskRightToLeftLanguages();
            initData.Add(registerAskRightToLeftLanguages.ToString(), (IMessage)registerAskRightToLeftLanguages);
            //->
            //<-adding to the initialization; messages to be supported by the comm. patter
            ResponseRightToLeftLanguages registerResponseRightToLeftLanguages = new ResponseRightToLeftLanguages((byte)0);
            initData.Add(registerResponseRightToLeftLanguages.ToString(), (IMessage)registerResponseRightToLeftLanguages);
            //->   
            //<-adding to the initialization; messages to be supported by the comm. patter
            ExecuteRightToLeftLanguages registerExecuteRightToLeftLanguages = new ExecuteRightToLeftLanguages((byte)0);
            initData.Add(registerExecuteRightToLeftLanguages.ToString(), (IMessage)registerExecuteRightToLeftLanguages);
            //->
            return initData;
        }

        /// <summary>
        /// List used to identify message received.
        /// The only message supported
        /// </summary>
        [ComVisible(false)]
        private static Dictionary<string, IMessage> messageList = Init();

        #region SoftMessage
        /// <summary>
        /// Initialization of the SOFT messages to support
        /// </summary>
        /// <returns>Supported messages</returns>
        [ComVisible(false)]
        private static Dictionary<string, IMessageSoft> InitSoft()
        {
            //Used to initialize the command manager
            Dictionary<string, IMessageSoft> initData = new Dictionary<string, IMessageSoft>();
            //soft message
            sfResponseTextualMessage registerMessageSoftResponseTextualMessage = new sfResponseTextualMessage((UInt16)0, (byte)0, (byte)0, null);
            initData.Add(registerMessageSoftResponseTextualMessage.FTFC(), (IMessageSoft)registerMessageSoftResponseTextualMessage);
            sfResponseColorIconYCbCr422Big registerMessageSoftResponseColorIconYCbCr422Big = new sfResponseColorIconYCbCr422Big((UInt16)0, (UInt16)0, (UInt16)0, null);
            initData.Add(registerMessageSoftResponseColorIconYCbCr422Big.FTFC(), (IMessageSoft)registerMessageSoftResponseColorIconYCbCr422Big);
            return initData;
        }


        [ComVisible(false)]
        private bool RegisterSoft(IMessageSoft message)
        {
            try
            {
                string key = ((MessageSoft)message).FTFC();
                if (messageListSoft.ContainsKey(key))
                {
                    return false;
                }
                messageListSoft.Add(key, message);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// List used to identify message received.
        /// The only message supported
        /// </summary>
        [ComVisible(false)]
        private static Dictionary<string, IMessageSoft> messageListSoft = InitSoft();

        #endregion

        /// <summary>
        /// Supported command list read
        /// </summary>
        [ComVisible(false)]
        public static Dictionary<string, IMessage> CommandsList
        {
            get { return messageList; }
        }
        /// <summary>
        /// Supported command list read
        /// </summary>
        [ComVisible(false)]
        public static Dictionary<string, IMessageSoft> CommandsListSoft
        {
            get { return messageListSoft; }
        }

        /// <summary>
        /// Disered command support
        /// </summary>
        /// <param name="pathDll">Path to the file .dll</param>
        [ComVisible(false)]
        public void RegisterFromDll(string pathDll)
        {
            //get the messages from the dll
            Assembly zAssembly = Assembly.LoadFrom(pathDll);
            Message zMsg = new Message();
            MessageSoft zMsgSoft = new MessageSoft();
            List<string> zListType = new List<string>();
            //all archive messages
            foreach (Type zType in zAssembly.GetTypes())
            {
                //is a class?
                if (zType.IsClass && !zType.IsAbstract && zType.GetConstructor(Type.EmptyTypes) != null)
                {
                    //subclass of MessageSoft?
                    if (zType.IsSubclassOf(typeof(MessageSoft)))
                    {
                        //the right inheritance
                        if (zType.BaseType.IsInstanceOfType(zMsgSoft) == false)
                        {
                            //create the type
                            IMessageSoft zMessage = Activator.CreateInstance(zType) as IMessageSoft;
                            string zStrMessageManager = zMessage.ToString();
                            //register it
                            Register(zMessage, zStrMessageManager);
                        }
                        else
                            zListType.Add(zType.FullName + " MessageSoft: " + zType.BaseType.IsInstanceOfType(typeof(MessageSoft)));
                    }
                    //subclass of Message?
                    else if (zType.IsSubclassOf(typeof(Message)))
                    {
                        //the right inheritance
                        if (zType.BaseType.IsInstanceOfType(zMsg) == false)
                        {
                            //create the type
                            IMessage zMessage = Activator.CreateInstance(zType) as IMessage;
                            string zStrMessageManager = zMessage.ToString();
                            //register it
                            Register(zMessage, zStrMessageManager);
                        }
                        else
                            zListType.Add(zType.FullName + " Message: " + zType.BaseType.IsInstanceOfType(typeof(Message)));
                    }
                    else
                        zListType.Add(zType.FullName);
                }
            }
        }

        /// <summary>
        /// Disered command support
        /// </summary>
        /// <param name="message">The desired command to support</param>
        /// <param name="type">Desired name for the message</param>
        [DispId(1)]
        public bool Register(IMessage message, string type)
        {
            try
            {
                //is a message soft?
                if (((object)message).GetType().IsSubclassOf(typeof(MessageSoft)))
                {
                    return RegisterSoft((IMessageSoft)message);
                }
                else
                {
                    bool zExist = false;
                    foreach (KeyValuePair<string, IMessage> msg in messageList)
                    {
                        if (message.FieldFT == msg.Value.FieldFT && message.FieldFC != null && msg.Value.FieldFC != null && message.FieldFC.Length == msg.Value.FieldFC.Length)
                        {
                            bool zEqual = true;
                            for (int c = 0; c < msg.Value.FieldFC.Length; c++)
                            {
                                if (message.FieldFC[c] != msg.Value.FieldFC[c])
                                {
                                    zEqual = false;
                                    break;
                                }
                            }
                            if (zEqual)
                            {
                                if (message.FieldPD != null && msg.Value.FieldPD != null && message.FieldPD[0] == msg.Value.FieldPD[0])
                                {
                                    zExist = true;
                                }
                            }
                            else
                                zExist = false;
                        }
                        if (zExist)
                            break;
                    }
                    if (!zExist)
                    {
                        messageList.Add(type, message);
                        return true;
                    }
                    else
                        return false;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Try to parse the command received and returns the respective class.
        /// </summary>
        /// <param name="ft">Received f></param>
        /// <param name="fc">Received fc></param>
        /// <param name="pd">Received pd></param>
        /// <returns>The command received</returns>
        [DispId(2)]
        public static IMessage TryParse(byte ft, byte[] fc, byte[] pd)
        {
            bool zExist = false;
            IMessage zGive = null;

            foreach (KeyValuePair<string, IMessage> msg in messageList)
            {
                if (ft == msg.Value.FieldFT && fc != null && msg.Value.FieldFC != null && fc.Length == msg.Value.FieldFC.Length)
                {
                    bool zEqual = true;
                    for (int c = 0; c < msg.Value.FieldFC.Length; c++)
                    {
                        if (fc[c] != msg.Value.FieldFC[c])
                        {
                            zEqual = false;
                            break;
                        }
                    }
                    if (zEqual)
                    {
                        if (pd != null && pd.Length > 0 && msg.Value.FieldPD != null && pd[0] == msg.Value.FieldPD[0])
                        {
                            zExist = true;
                        }
                    }
                    else
                        zExist = false;
                }
                if (zExist)
                {
                    zGive = msg.Value.Clone();
                    break;
                }
            }
            if (!zExist && fc != null && pd != null && pd.Length > 0)
            {
                string zFTFC = ft.ToString();
                for (int c = 0; c < fc.Length; c++)
                {
                    zFTFC += fc[c].ToString();
                }
                if (messageListSoft.ContainsKey(zFTFC))
                {
                    IMessageSoft zMsgSoft = messageListSoft[zFTFC];
                    if (zMsgSoft.IsValid(pd))
                    {
                        zGive = zMsgSoft.Clone(pd);
                    }
                }
            }
            return zGive;
        }

        /// <summary>
        /// Reads the supported messages list
        /// </summary>
        /// <returns>Supported messages list</returns>
        [DispId(3)]
        public object[] GetCommandList()
        {
            object[] zCommandList = new object[messageList.Keys.Count];
            int i = 0;
            foreach (string zKey in messageList.Keys)
            {
                zCommandList[i] = messageList[zKey];
                i++;
            }
            return zCommandList;
        }

        /// <summary>
        /// Reads the supported soft messages list
        /// </summary>
        /// <returns>Supported soft messages list</returns>
        [DispId(4)]
        public object[] GetCommandListSoft()
        {
            object[] zCommandList = new object[messageListSoft.Keys.Count];
            int i = 0;
            foreach (KeyValuePair<string, IMessageSoft> msg in messageListSoft)
            {
                zCommandList[i] = msg.Value;
                i++;
            }
            return zCommandList;
        }
    }
}
