/*
 * Builds readable text reports of device information and validation results, and handles
 * application shutdown. On exit, the core is fetched from its factory and its exit handler runs;
 * an unhandled thread exception just ends the application.
 */
using Nit.Pelsario.UpdateLib;
using System;
using System.Windows.Forms;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.MultimediaLib;

namespace Nit.Pelsario.Harness
{
	public partial class HarnessForm : System.Windows.Forms.Form
	{
		private string writeDevInfoData(DevInfoData info)
		{
			const string unset = "NOT SET";

			// Each null field prints as NOT SET, and versions print as Version.Release.Build, so
			// 2, 1 and 15 become 2.1.15.
			string msg = string.Format("\nModel Object: {0}" +
				"\nFirmware(VV.RR.BB): {1}" +
				"\nHardware(VV.RR.BB): {2}" +
				"\nDevice State: {3}" +
				"\nDevice Buffer: {4}",
				(info.ModObj == null ? unset : info.ModObj.ToString()), 
				(info.FwVersion == null ? unset : info.FwVersion.Version + "." + info.FwVersion.Release + "." + info.FwVersion.Build),
				(info.HwVersion == null ? unset : info.HwVersion.Version + "." + info.HwVersion.Release + "." + info.HwVersion.Build), 
				 (info.DeviceState == null ? unset : info.DeviceState.ToString()), 
				(info.BufferSize == null ? unset : info.BufferSize.ToString()));
			return msg;
		}

		// All events are to exit the application.
		private void OnApplicationExit(object sender, EventArgs e)
		{
			try
			{
				// The core is stored in coreObj. A NotSupportedException from fetching it or from
				// its exit handler is swallowed, so shutdown carries on.
				coreObj = CoreFactory.GetCore();
				coreObj.ExitHandler();
			}
			catch (System.NotSupportedException)
			{
				// must no be initialized if it does not exist...
			}
		}

		private static void AppUnhandledException(object sender, System.Threading.ThreadExceptionEventArgs e)
		{
			// The exception is neither shown nor logged; the application is simply asked to end.
			Application.Exit();
		}
		private string writeValidationResult(ValidationResult vr)
		{
			// A null result returns only these two newlines.
			string msg = "\n\n";
			if (vr != null)
			{
				if (vr.IsValid == ValidationResult.Validation.Success)
				{
					msg += "Device validation completed successfully.";
					if (vr.IsDowngrade == true)
					{
						msg += " WARNING: downgrade.";
					}
				}
				else
				{
					// Failure replaces the text rather than appending to it, so this message has
					// no leading blank lines.
					msg = "Device validation failed.";
				}
			}
			return msg;
		}

		#region Internal Methods

		#region Event Handlers

		private void propGridInfo_Click(object sender, EventArgs e)
		{
		}

		#endregion

		#endregion

		#region Auto Generated Code

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}
	}
	#endregion

}
