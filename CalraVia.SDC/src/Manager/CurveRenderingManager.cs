/*
 * Shows a live curve for one measurement mode, refreshed by polling. The factory turns the config
 * node's type attribute into a CurveRenderingMode. Once started, the manager runs a
 * System.Timers.Timer every 2000 ms, and each tick raises UpdateRequested to fetch data. The
 * returned object must be a two-element array holding a DataTable and a boxed double; when it is,
 * the update is marshalled onto the control's UI thread and dispatched by mode. Start and Stop
 * toggle polling through _isRunning, and Dispose stops polling before releasing the control.
 */
using System.Windows.Forms;
using CalraVia.Core.SDCCore;
using Calravia.ModBusCurve;
using System;
using System.Data;
using System.Xml;
using System.Timers;

namespace CalraVia.SDC.Manager
{
    class CurveRenderingFactory
    {
        internal SDCComponent GetSDCComponent(SDCComponentConfiguration configuration)
        {
            // configuration must be a CurveRenderingConfiguration; otherwise the as cast gives
            // null and the property read throws.
            CurveRenderingConfiguration curveRenderingConfiguration = (configuration as CurveRenderingConfiguration);
    
            return new CurveRenderingManager(curveRenderingConfiguration.CurveMode);
        }
    }

    class CurveRenderingConfiguration : SDCComponentConfiguration
    {
        internal CurveRenderingMode CurveMode { get; set; }

        public CurveRenderingConfiguration(XmlNode n)
        {
            CurveMode = CurveRenderingMode.ImpedenzaELoop;

            // The type attribute must exist. Its value is lowercased first, so "IT" and "it" both
            // select IimpedenzaETime and "ig" selects IgiriETime. Anything else, including an
            // empty value, falls back to ImpedenzaELoop.
            switch (n.Attributes["type"].Value.ToLower())
            {
                case "it":
                    CurveMode = CurveRenderingMode.IimpedenzaETime;
                    break;

                case "ig":
                    CurveMode = CurveRenderingMode.IgiriETime;
                    break;

                default:
                    CurveMode = CurveRenderingMode.ImpedenzaELoop;
                    break;
            }
        }
    }
    internal class CurveRenderingManager: SDCComponent , CalraVia.Core.SDCCore.Interfaces.IStartStop
    {
        //Schedule graphic data update every 2 sec
        const int interval = 2000;

        //Event raised when update request is made
        internal event GetDataForControlEventHandler UpdateRequested;

        private CurveRenderingMode _renderingMode;

        /// <summary>
        /// A new timer is created on each StartPolling, and StopPolling never resets this field to
        /// null.
        /// </summary>
        System.Timers.Timer _timer = null;

        private BTCurveRendering _curveRendering = null;

        /// <summary>
        /// Guards Start and Stop, so repeated Start calls create only one timer, and Stop without a
        /// running timer does nothing.
        /// </summary>
        bool _isRunning;

        internal CurveRenderingManager(CurveRenderingMode renderingMode)
        {
            _isRunning = false;
            _renderingMode = renderingMode;
            _curveRendering = new BTCurveRendering();
        }

        /// <summary>
        /// The Elapsed handler runs on a thread-pool thread, not the UI thread, which is why
        /// updates go through SafeUpdateGraphic.
        /// </summary>
        void StartPolling() {
            //Initialize timer for graphic update at regular intervals
            _timer = new System.Timers.Timer();
            _timer.Elapsed += new ElapsedEventHandler(_timer_Elapsed);
            _timer.Interval = interval;
            _timer.Start();
        }

        void StopPolling()
        {
            if (_timer != null)
            {
                _timer.Stop();
                _timer.Elapsed -= new ElapsedEventHandler(_timer_Elapsed);
                _timer.Dispose();
            }
        }

        //Request graphic data update
        void _timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            DoUpdate();
        }


        private void DoUpdate()
        {
            if (UpdateRequested != null)
            {
                // With several subscribers, only the last handler's return value reaches outData,
                // as with any multicast delegate that returns a value.
                object outData = UpdateRequested(_renderingMode);

                DataTable DT;
                double INominale;

                //Retrieve parameters
                if (CurveRenderingManager.RetrieveSpecificParams(outData, out DT, out INominale))
                {
                    //Update graphic realtime
                    SafeUpdateGraphic(DT, INominale);
                }
            }
        }

        /// <summary>
        /// Example: { table, 12.5 } yields true with DT = table and INominale = 12.5. A boxed int,
        /// as in { table, 12 }, fails the unboxing cast and returns false from the catch, although
        /// DT has already been set. A first element that is not a DataTable still returns true with
        /// DT null. Null, non-array or wrong-length input returns false.
        /// </summary>
        private static bool RetrieveSpecificParams(object obj, out DataTable DT, out double INominale)
        {
            DT = null;
            INominale = 0;
            //Retrieve DataTable and INominale
            try
            {
                object[] outobj = obj as object[];
                if (outobj == null)
                    return false;
                
                if (outobj.Length != 2)
                    return false;

                DT = outobj[0] as DataTable;
                INominale = (double)outobj[1];
                return true;
            }
            catch
            {
                return false;
            }
        }

        private void SafeUpdateGraphic(DataTable DT, double INominale)
        {
            // Dispose may run on the UI thread meanwhile: the control is read once, and a late
            // timer tick that finds it gone or disposed exits here.
            BTCurveRendering curveRendering = _curveRendering;
            if (curveRendering == null || curveRendering.IsDisposed)
            return;

            //Realtime update graphic control through thread switching
            if (curveRendering.InvokeRequired)
            {
                // Invoke blocks the timer thread until the UI thread has run this same method
                // again. There the disposal check repeats, InvokeRequired is false, and control
                // falls through to UpdateControl.
                SafeUpdateGraphicCallback d = new SafeUpdateGraphicCallback(SafeUpdateGraphic);
                curveRendering.Invoke(d, new object[] { DT, INominale });
            }
            else
            {
                UpdateControl(DT, INominale);
            }

        }

        private delegate void SafeUpdateGraphicCallback(DataTable DT, double INominale);

        private void UpdateControl(DataTable DT, double INominale)
        {
            //Update graphic depending on requested matching type
            switch (_renderingMode)
            {
                case CurveRenderingMode.IimpedenzaETime:
                    _curveRendering.RefreshCurveIT(DT, INominale);
                    break;

                case CurveRenderingMode.IgiriETime:
                    _curveRendering.RefreshCurveIG(DT, INominale);
                    break;

                // Loop mode has no refresh call here, so its ticks draw nothing.
                case CurveRenderingMode.ImpedenzaELoop:
                    break;
            }
        }

        #region SDCComponent Members

        public override UserControl TheControl
        {
            get
            {
                return _curveRendering;
            }
        }

        /// <summary>
        /// Only docks the control; polling does not begin until Start.
        /// </summary>
        public override void Init()
        {
            //Anchor control to parent control
            _curveRendering.Dock = DockStyle.Fill;
        }

        public override void Draw()
        {
            // Draws once immediately on the calling thread, without waiting for the first tick;
            // when called from the UI thread, no Invoke happens.
            DoUpdate();
        }

        /// <summary>
        /// Stops a running timer, then disposes the control; a tick already under way finds the
        /// control gone and draws nothing.
        /// </summary>
        public override void Dispose()
        {
            //parent closed - stop polling and dispose child
            Stop();
            if (_curveRendering != null)
            {
                _curveRendering.Dispose();
                _curveRendering = null;
            }
        }

        #endregion

        #region IStartStop Members


        public void Start()
        {
            if (_isRunning == false)
            {
                StartPolling();
                _isRunning = true;
            }
        }

        /// <summary>
        /// Dispose also calls this, so a component that was never started disposes without touching
        /// a timer.
        /// </summary>
        public void Stop()
        {
            if (_isRunning == true)
            {
                StopPolling();
                _isRunning = false;
            }
        }

        public bool IsRunning()
        {
            return _isRunning;
        }

        #endregion
    }
}
