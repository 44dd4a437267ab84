/*
 * Wraps a repeating timer that raises TimerElapsed every 1.8 seconds while running. Start creates
 * a fresh timer only when not already running, and Stop disposes it, so a second call of either
 * does nothing more.
 */
using System;
using System.Timers;

namespace CalraVia.GUI.CurveRendering
{
    internal class Polling
    {
        #region Members
        private const int _interval = 1800;
        private bool _isRunning;
        private Timer _timer;
        #endregion

        #region Properties
        internal bool IsRunning
        {
            get { return _isRunning; }
        }
        #endregion

        #region Events
        internal event EventHandler TimerElapsed;
        #endregion

        internal Polling()
        {
            _isRunning = false;
        }

        internal void Start()
        {
            if (!_isRunning)
            {
                // A new timer is needed on each Start, since Stop disposes the previous one.
                _timer = new Timer();
                _timer.Elapsed += _timer_Elapsed;
                _timer.Interval = _interval;
                _timer.Start();
            }

            _isRunning = true;
        }

        internal void Stop()
        {
            if (_isRunning && _timer != null)
            {
                _timer.Stop();
                _timer.Elapsed -= _timer_Elapsed;
                _timer.Dispose();
                _timer = null;
            }

            _isRunning = false;
        }

        private void _timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Ticks arrive on a thread-pool thread rather than the UI thread, and they pass null
            // event arguments to handlers.
            TimerElapsed?.Invoke(this, null);
        }

        internal void Dispose()
        {
            Stop();
        }
    }
}
