// Stand-in for the product's live chart control Calravia.ModBusCurve.BTCurveRendering, which is not in
// the repository. Only the members the step panel calls are here; the drawing is done by the ZedGraph
// package.
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using ZedGraph;

namespace Calravia.ModBusCurve
{
    /// <summary>
    /// What a chart shows: the loop of impedance, or current against time (IT), or revolutions
    /// against time (IG).
    /// </summary>
    public enum CurveRenderingMode
    {
        ImpedenzaELoop,
        IimpedenzaETime,
        IgiriETime
    }

    /// <summary>
    /// A chart of the samples in a DataTable: the first column is the x axis, each further numeric
    /// column is a curve, and the nominal current is a horizontal line.
    /// </summary>
    public class BTCurveRendering : UserControl
    {
        private readonly ZedGraphControl _graph;

        public BTCurveRendering()
        {
            _graph = new ZedGraphControl();
            _graph.Dock = DockStyle.Fill;
            _graph.IsShowPointValues = true;
            Controls.Add(_graph);
        }

        /// <summary>
        /// Draws the samples as current against time.
        /// </summary>
        public void RefreshCurveIT(DataTable dt, double iNominale)
        {
            Draw("I / t", "t", "I", dt, iNominale);
        }

        /// <summary>
        /// Draws the samples as revolutions against time.
        /// </summary>
        public void RefreshCurveIG(DataTable dt, double iNominale)
        {
            Draw("I / giri", "t", "giri", dt, iNominale);
        }

        private void Draw(string title, string xTitle, string yTitle, DataTable dt, double iNominale)
        {
            GraphPane pane = _graph.GraphPane;
            pane.CurveList.Clear();
            pane.Title.Text = title;
            pane.XAxis.Title.Text = xTitle;
            pane.YAxis.Title.Text = yTitle;

            if (dt != null && dt.Columns.Count > 1)
            {
                Color[] colors = { Color.Blue, Color.Green, Color.Orange, Color.Purple };
                for (int c = 1; c < dt.Columns.Count; c++)
                {
                    PointPairList points = new PointPairList();
                    foreach (DataRow row in dt.Rows)
                    {
                        points.Add(Convert.ToDouble(row[0]), Convert.ToDouble(row[c]));
                    }
                    pane.AddCurve(dt.Columns[c].ColumnName, points, colors[(c - 1) % colors.Length], SymbolType.None);
                }

                if (dt.Rows.Count > 0)
                {
                    PointPairList nominal = new PointPairList();
                    nominal.Add(Convert.ToDouble(dt.Rows[0][0]), iNominale);
                    nominal.Add(Convert.ToDouble(dt.Rows[dt.Rows.Count - 1][0]), iNominale);
                    pane.AddCurve("I nominale", nominal, Color.Red, SymbolType.None);
                }
            }

            _graph.AxisChange();
            _graph.Invalidate();
        }
    }
}
