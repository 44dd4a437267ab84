/*
 * Describes one menu entry: a key, one enable flag for each page and monitoring combination, one
 * flag for the data-error state, and a visibility flag. IsEnabled picks the flag that matches the
 * page and monitoring state, and the data-error flag overrides all of them. SetDisabled clears the
 * page flags only, and Hide and Show only toggle Visible.
 */
using CalraVia.ModbusBehavior.Model;

namespace CalraVia.ModbusBehavior.Model
{
    internal class MenuItem
    {
        /// <summary>
        /// Flags come in page order: nothing, monitoring active and not active, curve active and
        /// not active, configuring active and not active, then data error. Every item starts
        /// visible.
        /// </summary>
        internal MenuItem(string key, bool enabledOnNothingPanel, bool enabledOnMonitoringWhenMonitoringIsActive, bool enabledOnMonitoringWhenMonitoringIsNotActive, bool enabledOnCurveWhenMonitoringIsActive, bool enabledOnCurveWhenMonitoringIsNotActive, bool enabledOnConfiguringWhenMonitoringIsActive, bool enabledOnConfiguringWhenMonitoringIsNotActive, bool enableOnDataError)
        {
            Key = key;
            EnabledOnNothingPanel = enabledOnNothingPanel;
            EnabledOnMonitoringWhenMonitoringIsActive = enabledOnMonitoringWhenMonitoringIsActive;
            EnabledOnMonitoringWhenMonitoringIsNotActive = enabledOnMonitoringWhenMonitoringIsNotActive;
            EnabledOnCurveWhenMonitoringIsActive = enabledOnCurveWhenMonitoringIsActive;
            EnabledOnCurveWhenMonitoringIsNotActive = enabledOnCurveWhenMonitoringIsNotActive;
            EnabledOnConfiguringWhenMonitoringIsActive = enabledOnConfiguringWhenMonitoringIsActive;
            EnabledOnConfiguringWhenMonitoringIsNotActive = enabledOnConfiguringWhenMonitoringIsNotActive;
            EnabledOnDataError = enableOnDataError;
            Visible = true;
        }

        #region Property

        /// <summary>
        /// Identifies the item in host menu events and is also what ToString returns.
        /// </summary>
        internal string Key { get; private set; }

        internal bool EnabledOnNothingPanel { get; set; }

        internal bool EnabledOnMonitoringWhenMonitoringIsActive { get; set; }

        internal bool EnabledOnMonitoringWhenMonitoringIsNotActive { get; set; }

        internal bool EnabledOnCurveWhenMonitoringIsActive { get; set; }

        internal bool EnabledOnCurveWhenMonitoringIsNotActive { get; set; }

        internal bool EnabledOnConfiguringWhenMonitoringIsActive { get; set; }

        internal bool EnabledOnConfiguringWhenMonitoringIsNotActive { get; set; }

        internal bool EnabledOnDataError { get; set; }

        internal bool Visible { get; private set; }

        #endregion Property

        #region Internal method

        /// <summary>
        /// Example: on the Curve page with monitoring active and no data error, this returns
        /// EnabledOnCurveWhenMonitoringIsActive. The same call with isDataError true returns
        /// EnabledOnDataError whatever the page.
        /// </summary>
        internal bool IsEnabled(PcsCurrentPage currentConfiguration, bool isMonitoringActive, bool isDataError)
        {
            if (isDataError)
                return EnabledOnDataError;

            switch (currentConfiguration)
            {
                case PcsCurrentPage.Nothing:
                    return EnabledOnNothingPanel;
                case PcsCurrentPage.Monitoring:
                // ValuesMonitor shares the Monitoring flags.
                case PcsCurrentPage.ValuesMonitor:
                    return
                        !isMonitoringActive
                            ? EnabledOnMonitoringWhenMonitoringIsNotActive
                            : EnabledOnMonitoringWhenMonitoringIsActive;
                case PcsCurrentPage.Curve:
                    return
                        !isMonitoringActive
                            ? EnabledOnCurveWhenMonitoringIsNotActive
                            : EnabledOnCurveWhenMonitoringIsActive;
                case PcsCurrentPage.Configuration:
                    return
                        !isMonitoringActive
                            ? EnabledOnConfiguringWhenMonitoringIsNotActive
                            : EnabledOnConfiguringWhenMonitoringIsActive;
            }
            // Any page value not listed above counts as enabled.
            return true;
        }

        /// <summary>
        /// EnabledOnDataError is not cleared, so a disabled item can still be enabled in the
        /// data-error state.
        /// </summary>
        internal void SetDisabled()
        {
            EnabledOnNothingPanel = false;
            EnabledOnMonitoringWhenMonitoringIsActive = false;
            EnabledOnMonitoringWhenMonitoringIsNotActive = false;
            EnabledOnCurveWhenMonitoringIsActive = false;
            EnabledOnCurveWhenMonitoringIsNotActive = false;
            EnabledOnConfiguringWhenMonitoringIsActive = false;
            EnabledOnConfiguringWhenMonitoringIsNotActive = false;
        }

        /// <summary>
        /// Visibility is separate from enablement; IsEnabled does not read it.
        /// </summary>
        internal void Hide()
        {
            Visible = false;
        }

        internal void Show()
        {
            Visible = true;
        }

        #endregion Internal method

        #region Overrided method

        public override string ToString()
        {
            return Key;
        }

        #endregion Overrided method
    }
}
