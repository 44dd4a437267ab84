/*
 * Owns the chart control and draws one curve type into it. Update may be called from a timer
 * thread. In that case it re-enters itself through Invoke on the control's UI thread, then
 * dispatches on the fixed curve type to the matching refresh method. After Dispose the control is
 * gone and updates return at once.
 */
using CalraVia.Core.CommonEnums;
using CalraVia.Core.Logging;
using Calravia.ModBusCurve;
using System.Data;
using System.Windows.Forms;

namespace CalraVia.GUI.CurveRendering.Gui
{
    internal class GraphicComponentManager
    {
        #region Members
        private BTCurveRendering _curveRendering;
        private readonly ModbusCurveType _renderingMode;
        private readonly Logger _logger;
        #endregion

        #region Delegates
        /// <summary>
        /// Matches Update's signature so that Update itself can be marshalled to the UI thread.
        /// </summary>
        private delegate void SafeUpdateGraphicCallback(DataTable DT, double INominale);
        #endregion

        #region Properties
        internal UserControl GetControl { get { return _curveRendering; } }
        #endregion

        internal GraphicComponentManager(ModbusCurveType renderingMode, Logger logger)
        {
            _logger = logger;
            _renderingMode = renderingMode;
            _curveRendering = new BTCurveRendering();
            // Fills its parent so the chart takes the whole host area.
            _curveRendering.Dock = DockStyle.Fill;
        }

        internal void Update(DataTable DT, double INominale)
        {
            if (_curveRendering == null)
                return;

            if (_curveRendering.InvokeRequired)
            {
                SafeUpdateGraphicCallback safeCallback = new SafeUpdateGraphicCallback(Update);
                // Invoke runs the call synchronously on the UI thread, so the calling thread
                // blocks until drawing ends. The re-entered Update then sees InvokeRequired as
                // false and draws directly.
                _curveRendering.Invoke(safeCallback, new object[] { DT, INominale });
            }
            else
            {
                UpdateControl(DT, INominale);
            }
        }

        private void UpdateControl(DataTable DT, double INominale)
        {
            switch (_renderingMode)
            {
                // Error mode, which comes from a missing or unknown configured type, draws nothing
                // and logs nothing.
                case ModbusCurveType.Error:
                    break;

                case ModbusCurveType.It:
                    Log(">>> CurveRendering : Start RefreshCurveIt");
                    _curveRendering.RefreshCurveIT(DT, INominale);
                    Log(">>> CurveRendering : End RefreshCurveIt");
                    break;

                case ModbusCurveType.Ig:
                    Log(">>> CurveRendering : Start RefreshCurveIg");
                    _curveRendering.RefreshCurveIG(DT, INominale);
                    Log(">>> CurveRendering : End RefreshCurveIg");
                    break;

                case ModbusCurveType.Idn:
                    Log(">>> CurveRendering : Start RefreshCurveIdn");
                    _curveRendering.RefreshCurveIDn(DT, INominale);
                    Log(">>> CurveRendering : End RefreshCurveIdn");
                    break;

                default:
                    break;
            }
        }

        private void Log(string message)
        {
            // With no logger, messages are dropped.
            if (_logger != null)
                _logger.Log(message);
        }

        internal void Dispose()
        {
            if (_curveRendering != null)
            {
                _curveRendering.Dispose();
                _curveRendering = null;
            }
        }
    }
}
