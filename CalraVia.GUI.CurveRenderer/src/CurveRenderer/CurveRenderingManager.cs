/*
 * Hosts a curve chart as a component and refreshes it on a polling timer or on an explicit Draw
 * call. The curve type comes from the configuration's "type" attribute and stays fixed for the
 * object's life. Each refresh raises "crUpdateRequested" to get the data, unpacks the reply with
 * DataConverter and hands it to GraphicComponentManager, which draws on the UI thread. Start and
 * Stop raise polling and curve events around the timer, and Dispose tears down the timer before
 * the chart.
 */
using CalraVia.Core.CommonEnums;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.GUI.CurveRendering;
using CalraVia.GUI.CurveRendering.Converter;
using CalraVia.GUI.CurveRendering.Gui;
using CalraVia.GUI.Template.v2;
using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;

namespace CalraVia.GUI.CurveRenderer
{
    public class CurveRenderingManager : SDCComponent, IStartStop
    {
        #region Members
        private readonly ModbusCurveType _renderingMode;
        private GraphicComponentManager _graphicCmpMng;
        private Polling _polling;
        private bool _updatingGraphic;
        #endregion

        #region Properties
        public override UserControl TheControl
        {
            get { return _graphicCmpMng.GetControl; }
        }
        #endregion

        #region Constructors
        public CurveRenderingManager(string applicationName, SDCComponentConfiguration configuration, string language, string basePath, string workingFolder, bool textId, BTThemeParser themeParser, Logger logger, TxtResourceManager callerResourceManager)
            : base(applicationName, configuration, language, basePath, workingFolder, textId, themeParser, logger, callerResourceManager)
        {
            _renderingMode = ParseCurveRenderingMode(configuration.Attributes["type"]);

            _graphicCmpMng = new GraphicComponentManager(_renderingMode, Logger);
            _polling = new Polling();
            _polling.TimerElapsed += _polling_TimerElapsed;
        }

        /// <summary>
        /// Matching ignores case, so "IG" and "ig" both give Ig. A missing, empty or unknown value
        /// gives Error, and under Error each refresh still fetches data but draws nothing.
        /// </summary>
        private static ModbusCurveType ParseCurveRenderingMode(string curveRenderingMode)
        {
            ModbusCurveType modbusCurveType = ModbusCurveType.Error;

            if (String.IsNullOrEmpty(curveRenderingMode))
                return modbusCurveType;

            switch (curveRenderingMode.ToLower())
            {
                case "it":
                    modbusCurveType = ModbusCurveType.It;
                    break;

                case "ig":
                    modbusCurveType = ModbusCurveType.Ig;
                    break;

                case "idn":
                    modbusCurveType = ModbusCurveType.Idn;
                    break;

                default:
                    break;
            }

            return modbusCurveType;
        }
        #endregion

        #region Event Handling
        private void _polling_TimerElapsed(object sender, EventArgs e)
        {
            DoUpdate();
        }

        private void DoUpdate()
        {
            Logger.Log("[CurveRenderingManager][DoUpdate]");

            // Skips a refresh while an earlier one is still drawing, for example a timer tick that
            // arrives during a Draw call. The flag is set only after the data has been fetched, so
            // it guards the drawing step alone.
            if (_updatingGraphic)
            {
                Logger.Log("[CurveRenderingManager][DoUpdate] a graphic update is running. skipping update.");
                return;
            }

            Dictionary<string, object> dictionary = new Dictionary<string, object>();

            dictionary.Add("arg", this._renderingMode);

            // The reply must be a two-element array holding a DataTable and a double. Any other
            // reply makes the conversion fail, and the refresh is dropped without a log entry.
            object returnObject = base.RaiseEvent("crUpdateRequested", dictionary);

            DataTable dt = null;

            double iNominale = 0;

            if (DataConverter.TryGetSpecificParameters(returnObject, out dt, out iNominale))
            {
                try
                {
                    _updatingGraphic = true;

                    if (_graphicCmpMng != null)
                    {
                        _graphicCmpMng.Update(dt, iNominale);
                    }
                }
                finally
                {
                    // Cleared in finally so that an exception while drawing does not leave every
                    // later refresh skipped.
                    _updatingGraphic = false;
                }
            }
        }
        #endregion

        #region Overridden members
        public override void Init()
        {
        }

        public override void Draw()
        {
            DoUpdate();
        }

        /// <summary>
        /// The timer is unhooked and stopped before the chart is disposed, so no new tick starts an
        /// update against it.
        /// </summary>
        public override void Dispose()
        {
            if (_polling != null)
            {
                _polling.TimerElapsed -= _polling_TimerElapsed;
                _polling.Dispose();
                _polling = null;
            }

            if (_graphicCmpMng != null)
            {
                _graphicCmpMng.Dispose();
                _graphicCmpMng = null;
            }
        }
        #endregion

        #region IStartStop Members
        public void Start()
        {
            RaisePollingEvent("startPolling");

            RaiseEventWithoutParameters("curveStarted");

            // The start events go out before the first tick can fire. Stop reverses the order,
            // halting the timer before it announces the stop.
            _polling.Start();
        }

        public void Stop()
        {
            _polling.Stop();

            RaisePollingEvent("stopPolling");

            RaiseEventWithoutParameters("curveStopped");
        }

        public bool IsRunning()
        {
            return _polling.IsRunning;
        }
        #endregion

        #region Private members
        private void RaisePollingEvent(string idEvent)
        {
            Dictionary<string, object> par = new Dictionary<string, object>();
            par.Add("sender", this);
            RaiseEvent(idEvent, par);
        }

        private void RaiseEventWithoutParameters(string idEvent)
        {
            RaiseEvent(idEvent, new Dictionary<string, object>());
        }
        #endregion
    }
}
