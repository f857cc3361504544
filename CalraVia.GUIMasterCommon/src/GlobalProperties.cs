using System.IO;

namespace CalraVia.GUIMasterCommon
{
	public class GlobalProperties
	{
		/// <summary>
		/// Stored as int; starts as CheckModes.All (0) until SetCheckMode is called.
		/// </summary>
		private static int _checkMode = (int)CheckModes.All;
		/// <summary>
		/// Stays -1 until SetExpert is called.
		/// </summary>
		private static int _expert = -1;
				
		public static void	SetCheckMode(CheckModes checkMode)
		{
			_checkMode = (int)checkMode;
		}
		
		public static int GetCheckMode()
		{
			return _checkMode;
		}
		
		public static void SetExpert(int expert)
		{
			_expert = expert;
		}
		
		public static int GetExpert()
		{
			return _expert;
		}
		
		public static int BtESUlog { get; set; }

		/// <summary>
		/// Return the path of the current MHZ file
		/// </summary>
		/// <returns>path of the MHZ file</returns>
		public static string GetMHZFileName
		{
            // The same file name is used in two folders: this one in the exchange folder, the
            // temporary one in the babelFish folder.
            get { return Path.Combine(AppFolderManager.GetFolder(FolderTypes.ExchangeFolder), GuiMasterCommonConstants.MHZFILENAME); }
		}

		/// <summary>
		/// Return the path of the temporary MHZ file
		/// </summary>
		/// <returns>path of the MHZ file</returns>
		public static string GetTmpMHZFileName
		{
			get { return Path.Combine(AppFolderManager.GetFolder(FolderTypes.BabelFishFolder),GuiMasterCommonConstants.MHZFILENAME); }
		}



		/// <summary>
		/// Once set, nothing here clears it again for the rest of the process.
		/// </summary>
		private static bool _debugMode = false;
		public static void SetDebugMode()
		{
			//to run without manager (for debug purposes)
			_debugMode = true;
		}
		public static bool GetDebugMode()
		{
			return _debugMode;
		}
	}
}
