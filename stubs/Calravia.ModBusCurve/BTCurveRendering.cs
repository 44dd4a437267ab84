// Stand-in for Calravia.ModBusCurve.BTCurveRendering, the WinForms control that draws a Modbus
// device's curves: it keeps the last curve (a table of Current/Time points and the nominal
// current) and draws it as a line on log-log axes.
using System;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Calravia.ModBusCurve
{
    public class BTCurveRendering : UserControl
    {
        /// <summary>The curve drawn: IT, IG or IDn; null before the first.</summary>
        public string CurveName { get; private set; }
        public DataTable Curve { get; private set; }
        public double Nominal { get; private set; }

        public void RefreshCurveIT(DataTable dt, double nominal) { Show("IT", dt, nominal); }

        public void RefreshCurveIG(DataTable dt, double nominal) { Show("IG", dt, nominal); }

        public void RefreshCurveIDn(DataTable dt, double nominal) { Show("IDn", dt, nominal); }

        private void Show(string name, DataTable dt, double nominal)
        {
            CurveName = name;
            Curve = dt;
            Nominal = nominal;
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (Curve == null || Curve.Rows.Count < 2 || Width < 2 || Height < 2)
                return;
            double[] x = Curve.Rows.Cast<DataRow>().Select(r => Math.Log10((double)r["Current"])).ToArray();
            double[] y = Curve.Rows.Cast<DataRow>().Select(r => Math.Log10(Math.Max((double)r["Time"], 1e-3))).ToArray();
            double x0 = x.Min(), dx = Math.Max(x.Max() - x0, 1e-9), y0 = y.Min(), dy = Math.Max(y.Max() - y0, 1e-9);
            PointF[] points = x.Select((v, i) => new PointF((float)((v - x0) / dx * (Width - 1)), (float)((1 - (y[i] - y0) / dy) * (Height - 1)))).ToArray();
            e.Graphics.DrawLines(Pens.Blue, points);
            e.Graphics.DrawString(CurveName + "  In=" + Nominal, Font, Brushes.Black, 2, 2);
        }
    }
}
