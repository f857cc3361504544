using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Drawing;

using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.Command;

using Nit.Pelsario.Comm.CommandManager;


using Nit.Pelsario.MultimediaLib;

using ImageConverter = Nit.Pelsario.MultimediaLib.ImageConverter;


namespace Nit.Pelsario.Harness
{
	public class CommonForCommands
	{
		//--Add commands to manage by the harness--/
		
		
		//----------------C O N S T A N T S-----------------------> 
		private const short PD_INFOBYTEICON			= 4;
		private const short PD_INFOBYTEBIGICON		= 6;
		private const short PD_INFOBYTEFONTCHAR		= 5;
		private const short PD_INFOBYTETEXTUALMESSAGE	= 4;
		private const short PD_INFOBYTEAUDIOTRACK		= 4;
		private const short PD_INFOBYTELANGAUDIOTRACK	= 5;
		private const ushort FT_LENGHT				= 1;
		private const ushort PD_LENGHT				= 5;
		private const ushort FCS_LENGHT				= 2;
		//---------------------------------------------------------
		private static string[] listCommandSetIcon					= { "EXECUTEBWICON", "EXECUTEBWICONBIG", "EXECUTECOLORICONRGB",
																		"EXECUTECOLORICONRGBBIG", "EXECUTEGRAYICON", "EXECUTEGRAYICONBIG",
																			"EXECUTECOLORICONYCBCR422", "EXECUTECOLORICONYCBCR422BIG" };
		private static string[] listAckNackExecuteCommand			= { "ACK", "EXECUTEACK", "EXECUTENACK", "EXECUTEACKCONT"};
		
		private static string[] listCommandSetFont					= { "EXECUTEFONTCHAR", };
		private static string[] listCommandSetAudio					= { "EXECUTELANGAUDIOTRACK", "EXECUTEAUDIOTRACK", "EXECUTEAUDIOTRACKEX", };
		private static string[] listCommandTextualMessages			= { "EXECUTETEXTUALMESSAGE", "EXECUTETEXTUALMESSAGEEX", };
		
		/// <summary>
		/// It's get the defined command.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <returns>List of the defined commands</returns>
		public static List<string> GetListCommandsName(out Dictionary<string, IMessage> listManager)
		{
			List<string> list = new List<string>();

			// Hands back the controller's own dictionary, so changes the caller makes to it affect
			// the registry.
			listManager = CommandController.CommandsList;

			ICollection keyColl = CommandController.CommandsList.Keys;
			
			//Generic list object command	
			foreach (string s in keyColl)
			{
				list.Add(s);
				
			}
			return list;
		}
		/// <summary>
		/// It's get the list of harness defined command (command beginning with EXECUTE type IMessage type IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <returns>List of the defined harness commands</returns>
		public static List<string> GetListHarnessCommandsName(out Dictionary<string, IMessage> listManager)
		{
			List<string> list = new List<string>();
			listManager = new Dictionary<string, IMessage>();
			
			//Generic list object command try to cast in IParse type	
			foreach (string s in CommandController.CommandsList.Keys)
			{
				//find mobile command
				if (((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE |
						((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE_ACK )
				{
					//store command
					listManager.Add(s, CommandController.CommandsList[s]);
					//add to list
					list.Add(s);

				}
			}
			return list;
		}
		/// <summary>
		/// It's get the list of harness defined commands (command beginning with EXECUTE), in other manager the list of commands of kind IMessage and IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <param name="listSetCmdManager">List of the type IMessage command set command</param>
		/// <returns>List of the defined harness commands</returns>
		public static List<string> GetListHarnessCommandsName(out Dictionary<string, IMessage> listManager, 
																out Dictionary<string, IMessage> listSetCmdManager)
		{
			List<string> list = new List<string>();
			
			listManager = new Dictionary<string, IMessage>();
			listSetCmdManager = new Dictionary<string, IMessage>();
			
			//Generic list object command try to cast in IParse type	
			foreach (string s in CommandController.CommandsList.Keys)
			{
				//find mobile command 
				if (((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE |
						((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE_ACK )
				{
					listManager.Add(s, CommandController.CommandsList[s]);
					list.Add(s);

					if (isIconSetCommand(s)) listSetCmdManager.Add(s, CommandController.CommandsList[s]);
					
				}
			}
			list.Sort();
			return list;
		}
		/// <summary>
		/// It's get the list of harness defined commands (command beginning with EXECUTE), in other manager the list of commands of kind IMessage and IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <param name="listSetCmdManager">List of the type IMessage command set command</param>
		/// <returns>List of the defined harness commands</returns>
		public static List<string> GetListHarnessCommandsName(out Dictionary<string, IMessage> listManager, 
																out Dictionary<string, IMessage> listSetCmdManager
																, out Dictionary<string, IMessage> listSetAudioCmdManager)
		{
			List<string> list = new List<string>();
			
			listManager = new Dictionary<string, IMessage>();
			listSetCmdManager = new Dictionary<string, IMessage>();
			listSetAudioCmdManager = new Dictionary<string, IMessage>();
			
			//Generic list object command try to cast in IParse type	
			foreach (string s in CommandController.CommandsList.Keys)
			{
				//add mobile command
				if (((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE |
						((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE_ACK )
				{
					listManager.Add(s, CommandController.CommandsList[s]);
					list.Add(s);
					//icon matching
					if (isIconSetCommand(s)) listSetCmdManager.Add(s, CommandController.CommandsList[s]);
					//audio matching
					if (isAudioSetCommand(s)) listSetAudioCmdManager.Add(s, CommandController.CommandsList[s]);
					
				}
			}
			list.Sort();
			return list;
		}
		/// <summary>
		/// It's get the list of harness defined commands (command beginning with EXECUTE), in other manager the list of commands of kind IMessage and IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <param name="listSetIconCmdManager">List of the type IMessage command set command</param>
		///  <param name="listSetAudioCmdManager">List of the type IMessage audio command set command</param>
		/// <param name="listSetFontCmdManager">List of the type IMessage font command set command</param>
		/// <returns>List of the defined harness commands</returns>
		public static List<string> GetListHarnessCommandsName(out Dictionary<string, IMessage> listManager, 
																	out Dictionary<string, IMessage> listSetIconCmdManager,
																		out Dictionary<string, IMessage> listSetAudioCmdManager,
																			out Dictionary<string, IMessage> listSetFontCmdManager)
		{
			List<string> list = new List<string>();
			
			listManager = new Dictionary<string, IMessage>();
			listSetIconCmdManager = new Dictionary<string, IMessage>();
			listSetAudioCmdManager = new Dictionary<string, IMessage>();
			listSetFontCmdManager = new Dictionary<string, IMessage>();
			
			//Generic list object command try to cast in IParse type	
			foreach (string s in CommandController.CommandsList.Keys)
			{
				//add mobile command
				if (((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE |
						((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE_ACK )
				{
					listManager.Add(s, CommandController.CommandsList[s]);
					list.Add(s);
					//icon matching
					if (isIconSetCommand(s)) listSetIconCmdManager.Add(s, CommandController.CommandsList[s]);
					//audio matching
					if (isAudioSetCommand(s)) listSetAudioCmdManager.Add(s, CommandController.CommandsList[s]);
					//font matching
					if (isFontSetCommand(s)) listSetFontCmdManager.Add(s, CommandController.CommandsList[s]);
					
				}
			}
			list.Sort();
			return list;
		}
		/// <summary>
		/// It's get the list of harness defined commands (command beginning with EXECUTE), in other manager the list of commands of kind IMessage and IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <param name="listSetIconCmdManager">List of the type IMessage command set command</param>
		///  <param name="listSetAudioCmdManager">List of the type IMessage audio command set command</param>
		/// <param name="listSetFontCmdManager">List of the type IMessage font command set command</param>
		/// <returns>List of the defined harness commands</returns>
		public static List<string> GetListHarnessCommandsName(out Dictionary<string, IMessage> listManager, 
																	out Dictionary<string, IMessage> listSetIconCmdManager,
																		out Dictionary<string, IMessage> listSetAudioCmdManager,
																			out Dictionary<string, IMessage> listSetFontCmdManager,
																				out Dictionary<string, IMessage> listSetTextualMessageCmdManager)
		{
			List<string> list = new List<string>();
			
			listManager = new Dictionary<string, IMessage>();
			listSetIconCmdManager = new Dictionary<string, IMessage>();
			listSetAudioCmdManager = new Dictionary<string, IMessage>();
			listSetFontCmdManager = new Dictionary<string, IMessage>();
			listSetTextualMessageCmdManager = new Dictionary<string, IMessage>();
			
			//Generic list object command try to cast in IParse type	
			foreach (string s in CommandController.CommandsList.Keys)
			{

				//add mobile command
				if (((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE |
						((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE_ACK )
				{
					listManager.Add(s, CommandController.CommandsList[s]);
					list.Add(s);
					//icon matching
					if (isIconSetCommand(s)) listSetIconCmdManager.Add(s, CommandController.CommandsList[s]);
					//audio matching
					if (isAudioSetCommand(s)) listSetAudioCmdManager.Add(s, CommandController.CommandsList[s]);
					//font matching
					if (isFontSetCommand(s)) listSetFontCmdManager.Add(s, CommandController.CommandsList[s]);
					//textual messages matching
					if (isTextualMessageSetCommand(s)) listSetTextualMessageCmdManager.Add(s, CommandController.CommandsList[s]);
					
				}
			}
			list.Sort();
			return list;
		}
		/// <summary>
		/// It's get the list of harness defined commands (command beginning with EXECUTE), in other manager the list of commands of kind IMessage and IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <param name="listSetIconCmdManager">List of the type IMessage command set command</param>
		///  <param name="listSetAudioCmdManager">List of the type IMessage audio command set command</param>
		/// <param name="listSetFontCmdManager">List of the type IMessage font command set command</param>
		/// <returns>List of the defined harness commands</returns>
		public static List<string> GetListHarnessCommands(out Dictionary<string, IMessage> listManager, 
																	out Dictionary<string, IMessage> listSetIconCmdManager,
																		out Dictionary<string, IMessage> listSetAudioCmdManager,
																			out Dictionary<string, IMessage> listSetFontCmdManager,
																				out Dictionary<string, IMessage> listSetTextualMessageCmdManager)
		{
			List<string> list = new List<string>();
			
			listManager = new Dictionary<string, IMessage>();
			listSetIconCmdManager = new Dictionary<string, IMessage>();
			listSetAudioCmdManager = new Dictionary<string, IMessage>();
			listSetFontCmdManager = new Dictionary<string, IMessage>();
			listSetTextualMessageCmdManager = new Dictionary<string, IMessage>();
			
			//Generic list object command try to cast in IParse type	
			foreach (string s in CommandController.CommandsList.Keys)
			{
				//add mobile command
				if (((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE |
						((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE_ACK )
				{
					listManager.Add(s, CommandController.CommandsList[s]);
					list.Add(s);
					//icon matching
					if (isIconSetCommand(s)) listSetIconCmdManager.Add(s, CommandController.CommandsList[s]);
					//audio matching
					if (isAudioSetCommand(s)) listSetAudioCmdManager.Add(s, CommandController.CommandsList[s]);
					//font matching
					if (isFontSetCommand(s)) listSetFontCmdManager.Add(s, CommandController.CommandsList[s]);
					//textual messages matching
					if (isTextualMessageSetCommand(s)) listSetTextualMessageCmdManager.Add(s, CommandController.CommandsList[s]);	
				}
			}
			// Soft commands are merged after the standard ones, and on a duplicate key the
			// standard entry is kept. The name list may still hold the name twice.
			if (CommandController.CommandsListSoft != null)
			{
				Dictionary<string, IMessage> commList = new Dictionary<string, IMessage>();
				list.AddRange(GetListHarnessCommandsNameSoft(out commList));
				// mergin with soft/harness messages
				foreach (KeyValuePair<string, IMessage> kvp in commList)
					if (!listManager.ContainsKey(kvp.Key)) listManager.Add(kvp.Key, kvp.Value);
			}

			list.Sort();
			return list;
		}

		/// <summary>
		/// It's get the list of harness defined commands (command beginning with EXECUTE), in other manager the list of commands of kind IMessage and IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <returns>List of the defined harness commands</returns>
		public static List<string> GetListHarnessCommandsNameSoft(out Dictionary<string, IMessage> listManager)
		{
			List<string> list = new List<string>();
			
			listManager = new Dictionary<string, IMessage>();
			
			//Generic list object command try to cast in IParse type	
			foreach (KeyValuePair<string, IMessageSoft> kvp in CommandController.CommandsListSoft)
			{
				//add to list from soft object
				if (((IParse)kvp.Value).FieldFT == (byte)Command.ProtocolType.MOBILE |
						((IParse)kvp.Value).FieldFT == (byte)Command.ProtocolType.MOBILE_ACK )
				{
					// Soft commands are keyed by ToString(), not by their dictionary key, so two
					// soft commands with the same text make Add throw.
					listManager.Add(kvp.Value.ToString(), (IMessage)kvp.Value);
					list.Add(kvp.Value.ToString());
				}
			}
			list.Sort();
			return list;
		}

		/// <summary>
		/// It's get the list of simulator defined command (command beginning with ACK and NACK type IMessage type IParse), in other manager the list of commands of kind IMessage and IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <returns>List of the defined simulator commands</returns>
		public static List<string> GetListSimulatorCommandsName(out Dictionary<string, IMessage> listManager)
		{
			List<string> list = new List<string>();
			listManager = new Dictionary<string, IMessage>();
			
			bool isSimulatorCommand = false;
			//Generic list object command try to cast in IParse type	
			foreach (string s in CommandController.CommandsList.Keys)
			{
				isSimulatorCommand = false;
				//find server command
				if (((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.SERVER )
					isSimulatorCommand = true;
				else if (((IParse)(CommandController.CommandsList[s])).FieldFT == (byte)Command.ProtocolType.MOBILE_ACK )
					isSimulatorCommand = isACKOrNACKExecuteCommand(s);
				
				if (isSimulatorCommand)
				{
					//store command
					listManager.Add(s, CommandController.CommandsList[s]);
					//add to list
					list.Add(s);

				}
			}
			list.Sort();
			return list;
		}
		/// <summary>
		/// It's get the list of simulator defined commands (command beginning with ACK and NACK type IMessage type IParse), in other manager the list of commands of kind IMessage and IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <param name="softMessages">True, enable the loading of soft messages</param>
		/// <param name="stdMessages">True, enable the loading of standard messages</param>
		/// <returns>List of the defined simulator commands</returns>
		public static List<string> GetListSimulatorCommands(out Dictionary<string, IMessage> listManager, bool softMessages, bool stdMessages)
		{
			List<string> list = new List<string>();
			listManager = new Dictionary<string, IMessage>();
			
			
			// Soft commands are loaded first, so when both sets are requested a soft entry wins
			// over a standard one with the same name.
			if (softMessages)
			{
				Dictionary<string, IMessage> commList = new Dictionary<string, IMessage>();
				list.AddRange(GetListSimulatorCommandsNameSoft(out commList));
				// mergin with soft simulator messages
				foreach (KeyValuePair<string, IMessage> kvp in commList)
					 if (!listManager.ContainsKey(kvp.Key)) listManager.Add(kvp.Key, kvp.Value);
			}
			
			if (stdMessages)
			{  
				Dictionary<string, IMessage> commList = new Dictionary<string, IMessage>();
				list.AddRange(GetListSimulatorCommandsName(out commList));
				
				// mergin with std messages 
				foreach (KeyValuePair<string, IMessage> kvp in commList)
				 if (!listManager.ContainsKey(kvp.Key)) listManager.Add(kvp.Key, kvp.Value);
					
			}
			list.Sort();
			return list;
		}
		/// <summary>
		/// It's get the list of simulator defined commands (command beginning with ACK and NACK type IMessage type IParse), in other manager the list of commands of kind IMessage and IParse.
		/// </summary>
		/// <param name="listManager">List of the type IMessage command</param>
		/// <returns>List of the defined simulator commands</returns>
		public static List<string> GetListSimulatorCommandsNameSoft(out Dictionary<string, IMessage> listManager)
		{
			List<string> list = new List<string>();
			listManager = new Dictionary<string, IMessage>();
			
			if (CommandController.CommandsListSoft == null) return list;
			//Generic list object command try to cast in IParse type	
			foreach (KeyValuePair<string, IMessageSoft> kvp in CommandController.CommandsListSoft)
			{
				//find server command
				if (((IParse)kvp.Value).FieldFT == (byte)Command.ProtocolType.SERVER 
						|| ((IParse)kvp.Value).FieldFT == (byte)Command.ProtocolType.MOBILE_ACK )
				{
					//store command soft
					listManager.Add(kvp.Value.ToString(), (IMessage)kvp.Value);
					//add to list from soft object
					list.Add(kvp.Value.ToString());
				}
			}
			list.Sort();
			return list;
		}
		/// <summary>
		/// It's check if the image file name is a bitmap format
		/// </summary>
		public static bool IsBitmapFile(string fileName)
		{
			bool retValue = false;
			//Prepare the stream
			MemoryStream imageFile = Common.StreamFromFile(fileName);
			Image image = null;
			try
			{
				if (imageFile == null) retValue = false;
				else { 
					imageFile.Position = 0;
					//Try get image to test format bitmap
					image = System.Drawing.Image.FromStream(imageFile);
					if (image != null) retValue = true;
					else retValue = false;
				}
			}
			catch
			{
				retValue = false;
			}
			finally {
				if (imageFile != null) 
					{ imageFile.Close(); imageFile = null; }
				
				if (image != null) { image.Dispose(); image = null; }
			}
			return retValue;
		}
		/// <summary>
		/// It's return the file type
		/// </summary>
		/// <param name="fileName">File name</param>
		public static FileType GetFileType(string fileName)
		{
			string fileExtension = (new System.IO.FileInfo(fileName).Extension);
			// Matching is on the extension only and ignores case. Anything not listed yields None.
			switch (fileExtension.ToUpper())
			{
				case ".BMP" :
				case ".JPG" :
				case ".PNG" :
				case ".GIF" :
					{
						return FileType.ImageType;
					}
				case ".RAW" :
					{
						return FileType.AudioType;
					}
						
			}
			return FileType.None;
		}
		/// <summary>
		/// It's check if the fileName are of type whatType
		/// </summary>
		/// <param name="fileName">FileName</param>
		/// <param name="whatType">Audio, Image or Font</param>
		public static FileType GetFileType(string fileName , FileType whatType)
		{
			string fileExtension = (new System.IO.FileInfo(fileName).Extension);
			// For font requests only .BMP and .NFZ count, and every other extension gives None
			// even when it is a valid image.
			if (whatType == FileType.FontType)
			{
				if(fileExtension.ToUpper() == ".BMP" || fileExtension.ToUpper() == ".NFZ") return FileType.FontType;
				else return FileType.None;
			}
			
			switch (fileExtension.ToUpper())
			{
				case ".BMP" :
				case ".JPG" :
				case ".PNG" :
				case ".GIF" :
					{
						return FileType.ImageType;
					}
				case ".RAW" :
					{
						return FileType.AudioType;
					}
						
			}
			return FileType.None;
		}
		
		/// <summary>
		/// Sets the message content for simulator execute text message
		/// </summary>
		/// <param name="command">ExecuteTextMessage object</param>
		/// <param name="text">Text to sent to simulator</param>
		public static void SetExecuteTextualMessage(IMessage command, string text)
		{
			string cmdName = command.ToString();
			
			byte[] m = Common.GetByteBigEndianFromMessage(text);
			
			byte[] sendMessage;
			
			// The payload is 4 header bytes plus the encoded text. Convert.ToUInt16 throws if the
			// total goes past 65535.
			ushort infoLenght = Convert.ToUInt16(m.Length+ PD_INFOBYTETEXTUALMESSAGE);
			
			((IParse)command).FieldPD[2] = (byte) infoLenght;
			((IParse)command).FieldPD[1] = (byte)(infoLenght >> 8);
			
			sendMessage = new byte[infoLenght];
			sendMessage[0] = 0;				//MSG ID
			sendMessage[1] = 1;				//MSG ID
			sendMessage[2] = 0;				//MSG Length
			// This byte is the character count of the string, not the encoded byte count, and the
			// cast keeps only the low 8 bits.
			sendMessage[3] = (byte)text.Length;				
			// The text bytes start right after the 4 header bytes, so the array length matches the
			// length put into PD.
			m.CopyTo(sendMessage, PD_INFOBYTETEXTUALMESSAGE);
			
			command.FieldINFO  = sendMessage;
			
		}
		
		/// <summary>
		/// It's set the object command type ExecuteIcon, ExecuteIconBig, ExecuteAudioTrack, ExecuteFontChar with the pathfile content
		/// </summary>
		/// <param name="command">ExecuteIcon, ExecuteIconBig or ExecuteAudioTrack or ExecuteFontChar command object</param>
		/// <param name="pathFile">Path file content to include in the object command file</param>
		public static void SetExecuteIconAudioCommand(IMessage command, string pathFile)
		{
			string kindObjectType = command.ToString();
			
			// Matching ignores case, while the original name is passed on to the builders. Unknown
			// names leave the command unchanged.
			switch (kindObjectType.ToUpper())
			{
				case "EXECUTEBWICON" :
					command.FieldINFO = GetInfoIconFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					break;
				case "EXECUTEGRAYICON":
					command.FieldINFO = GetInfoIconFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					break;
				case "EXECUTECOLORICONRGB":
					command.FieldINFO = GetInfoIconFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					break;
				case "EXECUTECOLORICONYCBCR422":
					command.FieldINFO = GetInfoIconFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					break;
				case "EXECUTECOLORICONRGBBIG" :
					command.FieldINFO = GetInfoBigIconFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					break;
				case "EXECUTEBWICONBIG" :
					command.FieldINFO = GetInfoBigIconFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					break;
				case "EXECUTEGRAYICONBIG" :
					command.FieldINFO = GetInfoBigIconFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					break;
				case "EXECUTECOLORICONYCBCR422BIG" :
					command.FieldINFO = GetInfoBigIconFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					break;
				case "EXECUTELANGAUDIOTRACK" :
				case "EXECUTEAUDIOTRACK" :
				case "EXECUTEAUDIOTRACKEX" :
					command.FieldINFO = GetInfoAudioFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					break;
				case "EXECUTEFONTCHAR" :
					{
						//To Bitmap file
						if (new System.IO.FileInfo(pathFile).Extension.ToUpper() != ".NFZ")
							command.FieldINFO = GetInfoFontCharFromFile(kindObjectType, pathFile, ((IParse)command).FieldPD);
					}
					break;
			}
		}

		internal static List<IMessage> GetMessagesNFZ(IMessage command, string pathFile)
		{
			//Ext file NFZ
			if (new System.IO.FileInfo(pathFile).Extension.ToUpper() != ".NFZ") return null;

			List<IMessage> msgs = null;

			string kindObjectType = command.ToString();
			
			// The stream is closed in finally even when a glyph check throws part way through the
			// loop.
			MemoryStream imageFile = null;
			try
			{
				if (kindObjectType.ToUpper() == "EXECUTEFONTCHAR")
				{
					//Prepare the stream
					imageFile = Common.StreamFromFile(pathFile);
					
					if (imageFile != null)
					{
						imageFile.Position = 0;
						ImageConverter conv = new ImageConverter();
						List<GraphicFont> graphFonts = conv.GetGraphicObjectsFromNFZ(imageFile);
						if (graphFonts != null && graphFonts.Count > 0)
						{
							msgs = new List<IMessage>();
							for (int i = 0; i < graphFonts.Count; i++)
							{
								byte[] codeByte = null;

								//check is 4 byte int in hex format
								if (Common.IsHexString(graphFonts[i].UnicodeName))
								{
									//convert in int
									codeByte = Common.StringToBytes(graphFonts[i].UnicodeName);
								}
								else throw new Exception(string.Format("{0}: '{1}' {2}.", "The font name", graphFonts[i].UnicodeName, "is not in unicode codification"));
								
								// StringToBytes must give exactly two bytes for the code, since
								// only completeMessage[0] and [1] hold it.
								if (codeByte.Length != 2)
									throw new Exception(string.Format("{0}. '{1}' {2}.", "The font name", graphFonts[i].UnicodeName, "is not valid, it is must be four characters long"));
								
								ExecuteFontChar cmd = new ExecuteFontChar();
								byte[] fileByteArray = graphFonts[i].ByteArray;
								// Each glyph payload is the 2 byte code, height, width and height
								// again, then the glyph bits, making 5 header bytes plus the
								// bitmap.
								ushort dataLenght = Convert.ToUInt16(fileByteArray.Length + PD_INFOBYTEFONTCHAR);
								cmd.FieldFT = (byte)Command.ProtocolType.MOBILE_ACK;
								cmd.FieldFC = new byte[1];
								cmd.FieldFC[0] = 0x69;
								// A PD of 3 bytes: type byte 5, then the payload length big endian
								// in bytes 1 and 2.
								cmd.FieldPD = new byte[3];
								cmd.FieldPD[0] = 5;
								cmd.FieldPD[2] = (byte)dataLenght;
								cmd.FieldPD[1] = (byte)(dataLenght >> 8);
								byte[] completeMessage = new byte[dataLenght];
								completeMessage[0] = codeByte[0];
								completeMessage[1] = codeByte[1];
								completeMessage[2] = (byte)graphFonts[i].OriginalImage.Size.Height;
								completeMessage[3] = (byte)graphFonts[i].OriginalImage.Size.Width;
								completeMessage[4] = (byte)graphFonts[i].OriginalImage.Size.Height;
								fileByteArray.CopyTo(completeMessage, PD_INFOBYTEFONTCHAR);
								cmd.FieldINFO = completeMessage;
								// The FCS is set last, after INFO, so it covers the complete glyph
								// message.
								cmd.CalculateFCS();
								msgs.Add(cmd);
							}
						}
					}
				
				}
				return msgs;
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				if (imageFile != null) 
					{ imageFile.Close(); imageFile.Dispose(); imageFile = null; }
			}
		}

		/// <summary>
		/// It get object type and file name and then return the info type icon, audio field
		/// </summary>
		/// <param name="objectType">Object type</param>
		/// <param name="pathFile">File path to transform</param>
		/// <param name="pd">Information field</param>
		public static byte[] GetInfoAudioFromFile(string objectType, string pathFile, byte[] pd)
		{
			byte[] info = null;
			try
			{
				//Prepare the stream
				MemoryStream audioFile = Common.StreamFromFile(pathFile);
				
				if (audioFile != null)
				{
					audioFile.Position = 0;
					AudioConverter audioConv = new AudioConverter();
					byte[] fileByteArray = audioConv.ConvertAudioToByteArray(audioFile);
					if (objectType.ToUpper() == "EXECUTEAUDIOTRACK")
					{
						// Plain and language tracks use a 16 bit length. Convert.ToUInt16 throws
						// once the audio plus its header passes 65535 bytes.
						ushort dataLenght = Convert.ToUInt16(fileByteArray.Length + PD_INFOBYTEAUDIOTRACK);
						pd[2] = (byte)dataLenght;
						pd[1] = (byte)(dataLenght >> 8);
						info = new byte[dataLenght];
						info[0] = 0;
						info[1] = 1;
						info[2] = 0;
						info[3] = 0;
						fileByteArray.CopyTo(info, PD_INFOBYTEAUDIOTRACK);
						return info;
					}
					else if (objectType.ToUpper() == "EXECUTEAUDIOTRACKEX")
					{
						// The extended track stores a 32 bit big endian length in PD bytes 1 to 4,
						// so its FieldPD must be at least 5 bytes long.
						uint dataLenght = Convert.ToUInt32(fileByteArray.Length + PD_INFOBYTEAUDIOTRACK);
						pd[4] = (byte)dataLenght;
						pd[3] = (byte)(dataLenght >> 8);
						pd[2] = (byte)(dataLenght >> 16);
						pd[1] = (byte)(dataLenght >> 24);
						info = new byte[dataLenght];
						info[0] = 0;
						info[1] = 1;
						info[2] = 0;
						info[3] = 0;
						fileByteArray.CopyTo(info, PD_INFOBYTEAUDIOTRACK);
						return info;
					} 
                    else if (objectType.ToUpper() == "EXECUTELANGAUDIOTRACK")
					{
						// The language track has one more header byte than the plain track, so the
						// audio starts at offset 5.
						ushort dataLenght = Convert.ToUInt16(fileByteArray.Length + PD_INFOBYTELANGAUDIOTRACK);
						pd[2] = (byte)dataLenght;
						pd[1] = (byte)(dataLenght >> 8);
						info = new byte[dataLenght];
						info[0] = 0;
						info[1] = 1;
						info[2] = 0;
						info[3] = 0;
						info[4] = 0;
						fileByteArray.CopyTo(info, PD_INFOBYTELANGAUDIOTRACK);
						return info;
					}	
				}
				
			}
			catch (Exception)
			{
				throw;
			}
			// Returns null when the file cannot be read or the command name matches none of the
			// three audio kinds.
			return info;
		}
		/// <summary>
		/// It get object type and file name and then return the info type font field
		/// </summary>
		/// <param name="objectType">Object type</param>
		/// <param name="pathFile">File path to transform</param>
		/// <param name="pd">Information field</param>
		public static byte[] GetInfoFontCharFromFile(string objectType, string pathFile, byte[] pd)
		{
			byte[] info = null;
			GraphicFont font = null;
			Bitmap image = null;
			try
			{
				image = new Bitmap(pathFile);
				// Width and height go into single INFO bytes, so each must be below 255.
				if (!checkPDDimension(image.Width, image.Height, 255)) throw new Exception("The file width and height must be minor than " + ((byte)255).ToString() + ".");
				// A black and white glyph costs one bit per pixel. The payload plus header must
				// fit a 16 bit length.
				if (!checkInfoDimension(objectType, image.Width, image.Height,PD_INFOBYTEFONTCHAR)) throw new Exception("The file size width and height are too big for INFO field to be sent to device.");
				ImageConverter imageConv = new ImageConverter();
				if (objectType.ToUpper() == "EXECUTEFONTCHAR") font = imageConv.ConvertBlackAndWhiteFontToByteArray(image);
				// info stays null when the name is not EXECUTEFONTCHAR, and pd is then left as it
				// was.
				if (font != null)
				{
					
					byte[] fileByteArray = font.ByteArray;
					//Set PD
					ushort dataLenght = Convert.ToUInt16(fileByteArray.Length + PD_INFOBYTEFONTCHAR);
					
					pd[2] = (byte)dataLenght;
					pd[1] = (byte)(dataLenght >> 8);
					
					info = new byte[dataLenght];
					info[0] = 0;
					info[1] = 1;
					// Height is written both before and after width. Any change must keep the 5
					// byte header matching PD_INFOBYTEFONTCHAR.
					info[2] = (byte)image.Size.Height;
					info[3] = (byte)image.Size.Width;
					info[4] = (byte)image.Size.Height;
					fileByteArray.CopyTo(info, PD_INFOBYTEFONTCHAR);
				}
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				if (image != null) image.Dispose();
			}
			return info;
		}
		/// <summary>
		/// It get object type and file name and then return the info type icon field
		/// </summary>
		/// <param name="objectType">Object type</param>
		/// <param name="pathFile">File path to transform</param>
		/// <param name="pd">Information field</param>
		public static byte[] GetInfoIconFromFile(string objectType, string pathFile, byte[] pd)
		{
			byte[] info = null;
			GraphicObject icon = null;
			Bitmap image = null;
			try
			{
				image = new Bitmap(pathFile);
				// Small icons store width and height in one byte each, so both must be below 255.
				if (!checkPDDimension( image.Width, image.Height , 255)) throw new Exception("The Icon width and height must be minor than " + ((byte)255).ToString() + ".");
				if (!checkInfoDimension(objectType, image.Width, image.Height, PD_INFOBYTEICON)) throw new Exception("The Icon size width and height are too big for INFO field to be sent to device.");
				ImageConverter imageConv = new ImageConverter();
				switch (objectType.ToUpper())
				{
					case "EXECUTEBWICON" :
						icon = imageConv.ConvertBlackAndWhiteImageToByteArray(image);
						break;

					case "EXECUTECOLORICONRGB":
						icon = imageConv.ConvertColorRGBImageToByteArray(image);
						break;
					case "EXECUTEGRAYICON" :
						icon = imageConv.ConvertGrey256ImageToByteArray(image);
						break;
					case "EXECUTECOLORICONYCBCR422":
						icon = imageConv.ConvertColorYCbCr422ImageToByteArray(image);
						break;
				}
				// icon is only set for the four small icon names, so any other name reaches here
				// with icon null.
				byte[] fileByteArray = icon.ByteArray;
				//Set PD
				ushort dataLenght = Convert.ToUInt16(fileByteArray.Length + PD_INFOBYTEICON);
				
				pd[2] = (byte)dataLenght;
				pd[1] = (byte)(dataLenght >> 8);

				info = new byte[dataLenght];
				info[0] = 0;
				info[1] = 1;
				info[2] = (byte)image.Size.Width;
				info[3] = (byte)image.Size.Height;
				fileByteArray.CopyTo(info, PD_INFOBYTEICON);
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				if (image != null) image.Dispose();
			}
			return info;
		}
		/// <summary>
		/// It get object type and file name and then return the info type icon field
		/// </summary>
		/// <param name="objectType">Object type</param>
		/// <param name="pathFile">File path to transform</param>
		/// <param name="pd">Information field</param>
		public static byte[] GetInfoBigIconFromFile(string objectType, string pathFile, byte[] pd)
		{
			byte[] info = null;
			GraphicObject icon = null;
			Bitmap image = null;
			try
			{
				image = new Bitmap(pathFile);
				// Big icons store width and height as two bytes each, so each must be below 65535.
				if (!checkPDDimension( image.Width, image.Height , 65535)) throw new Exception("The Icon width and height must be minor than " + ((ushort)65535).ToString() + ".");
				if (!checkInfoDimension(objectType, image.Width, image.Height, PD_INFOBYTEBIGICON)) throw new Exception("The Icon size width and height are too big for INFO field to be sent to device.");
				ImageConverter imageConv = new ImageConverter();
				switch (objectType.ToUpper())
				{
					case "EXECUTEBWICONBIG" :
						icon = imageConv.ConvertBlackAndWhiteImageToByteArray(image);
						break;
					case "EXECUTECOLORICONRGBBIG":
						icon = imageConv.ConvertColorRGBImageToByteArray(image);
						break;
					case "EXECUTEGRAYICONBIG" :
						icon = imageConv.ConvertGrey256ImageToByteArray(image);
						break;
					case "EXECUTECOLORICONYCBCR422BIG" :
						icon = imageConv.ConvertColorYCbCr422ImageToByteArray(image);
						break;
				}
				byte[] fileByteArray = icon.ByteArray;
				//Set PD
				ushort dataLenght = Convert.ToUInt16(fileByteArray.Length + PD_INFOBYTEBIGICON);
				
				pd[2] = (byte)dataLenght;
				pd[1] = (byte)(dataLenght >> 8);
				
				info = new byte[dataLenght];
				info[0] = 0;
				info[1] = 1;
				// Width and height are written big endian, high byte first, in INFO bytes 2 to 5.
				info[2] = (byte)(image.Size.Width >> 8);
				info[3] = (byte)image.Size.Width;
				info[4] = (byte)(image.Size.Height >> 8);
				info[5] = (byte)image.Size.Height;
				fileByteArray.CopyTo(info,PD_INFOBYTEBIGICON);
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				if (image != null) image.Dispose();
			}
			return info;
		}

		private static bool checkPDDimension(int width, int height, int maxByte)
		{
			// The bound is strict, so a dimension equal to maxByte is rejected.
			return (width < maxByte && height < maxByte);
		}

		/// <summary>
		/// Estimates the encoded size from the bits per pixel of each format and checks that size
		/// plus the header fits 16 bits. Names not listed return false, which makes callers throw.
		/// </summary>
		private static bool checkInfoDimension(string className, int width, int height, short constByte)
		{
			bool retValue = false;
			switch (className.ToUpper())
			{
				case "EXECUTEBWICON":
				case "EXECUTEBWICONBIG":
				case "EXECUTEFONTCHAR":
					// Black and white uses one bit per pixel. For example 64 x 64 / 8 + 4 = 516
					// bytes.
					retValue = (width * height ) / 8 + constByte <= ushort.MaxValue;
					break;
				case "EXECUTEGRAYICON":
				case "EXECUTEGRAYICONBIG":
					// Gray uses one byte per pixel. For example 100 x 100 + 4 = 10004 bytes.
					retValue = (width * height) + constByte <= ushort.MaxValue;
					break;
				case "EXECUTECOLORICONRGB":
				case "EXECUTECOLORICONRGBBIG":
					// RGB uses three bytes per pixel. For example 100 x 100 x 3 + 6 = 30006 bytes,
					// which is within limit.
					retValue = (width * height * 3) + constByte <= ushort.MaxValue;
					break;
				case "EXECUTECOLORICONYCBCR422":
				case "EXECUTECOLORICONYCBCR422BIG":
					// YCbCr 4:2:2 averages two bytes per pixel.
					retValue = (width * height * 2) + constByte <= ushort.MaxValue;
					break;
			}
			return retValue;
		}

		/// <summary>
		/// It get file name and then return the info type gray icon field
		/// </summary>
		/// <param name="pathFile">File path to transform</param>
		/// <param name="pd">Information field</param>
		public static byte[] GetInfoGrayIconFromFile(string pathFile, byte[] pd)
		{
			byte[] info = null;
			Bitmap image = null;
			try
			{
				image = new Bitmap(pathFile);
				// The check is inclusive here, so a 255 pixel side passes even though
				// checkPDDimension would reject it.
				if (image.Size.Width > 255 || image.Size.Height > 255) throw new Exception("The Icon size must be less than 255");
				ImageConverter imageConv = new ImageConverter();
				GraphicObject icon = imageConv.ConvertGrey256ImageToByteArray(image);
				byte[] fileByteArray = icon.ByteArray;
				//Set PD
				ushort dataLenght = Convert.ToUInt16(fileByteArray.Length + PD_INFOBYTEICON);
				
				pd[2] = (byte)dataLenght;
				pd[1] = (byte)(dataLenght >> 8);
				
				info = new byte[dataLenght];
				info[0] = 0;
				info[1] = 1;
				info[2] = (byte)image.Size.Width;
				info[3] = (byte)image.Size.Height;
				fileByteArray.CopyTo(info,PD_INFOBYTEICON);
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				if (image != null) image.Dispose();
			}
			return info;
		}
		/// <summary>
		/// It get file name and then return the info type black and white icon field
		/// </summary>
		/// <param name="pathFile">File path to transform</param>
		/// <param name="pd">Information field</param>
		public static byte[] GetInfoBWIconFromFile(string pathFile, byte[] pd)
		{
			byte[] info = null;
			Bitmap image = null;
			try
			{
				image = new Bitmap(pathFile);
				// The check is inclusive here, so a 255 pixel side passes even though
				// checkPDDimension would reject it.
				if (image.Size.Width > 255 || image.Size.Height > 255) throw new Exception("The Icon size must be less than 255");
				ImageConverter imageConv = new ImageConverter();
				GraphicObject icon = imageConv.ConvertBlackAndWhiteImageToByteArray(image);
				byte[] fileByteArray = icon.ByteArray;
				//Set PD
				short dataLenght = Convert.ToInt16(fileByteArray.Length + PD_INFOBYTEICON);
				
				pd[2] = (byte)dataLenght;
				pd[1] = (byte)(dataLenght >> 8);
				
				info = new byte[dataLenght];
				info[0] = 0;
				info[1] = 1;
				info[2] = (byte)image.Size.Width;
				info[3] = (byte)image.Size.Height;
				fileByteArray.CopyTo(info,PD_INFOBYTEICON);
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				if (image != null) image.Dispose();
			}
			return info;
		}
		
		
		/// <summary>
		/// It check for the type IMessage command if it's an icon set command message
		/// </summary>
		/// <param name="key">IMessage command name</param>
		/// <returns>True for icon set type command</returns>
		private static bool isIconSetCommand(string key)
		{
			// Membership is tested on the upper cased name, so registry keys match whatever their
			// case.
			return listCommandSetIcon.Contains<string>(key.ToUpper());
		}
		/// <summary>
		/// It check for the type IMessage command if it's an audio set command message
		/// </summary>
		/// <param name="key">IMessage command name</param>
		/// <returns>True for audio set type command</returns>
		private static bool isAudioSetCommand(string key)
		{
			return listCommandSetAudio.Contains<string>(key.ToUpper());
		}
		/// <summary>
		/// It check for the type IMessage command if it's an font charset command message
		/// </summary>
		/// <param name="key">IMessage command name</param>
		/// <returns>True for font set type command</returns>
		private static bool isFontSetCommand(string key)
		{
			return listCommandSetFont.Contains<string>(key.ToUpper());
		}
		/// <summary>
		/// It check for the type IMessage command if it's an ack or nack execute command message
		/// </summary>
		/// <param name="key">IMessage command name</param>
		/// <returns>True for ack or nack execute command message type command</returns>
		private static bool isACKOrNACKExecuteCommand(string key)
		{
			return listAckNackExecuteCommand.Contains<string>(key.ToUpper());
		}
		/// <summary>
		/// It's check for the type IMessage command if it's an textual messages set command message
		/// </summary>
		/// <param name="key">IMessage command name</param>
		/// <returns>True for textual messages set type command</returns>
		private static bool isTextualMessageSetCommand(string key)
		{
			return listCommandTextualMessages.Contains<string>(key.ToUpper());
		}
		/// <summary>
		/// It's return block of messages splitting a type IMessage object.
		/// </summary>
		/// <param name="completeMessage">Complete message to extract block of messages</param>
		/// <param name="maxByteToSend">Max byte that contain the block messages</param>
		/// <returns>Block of messages</returns>
		internal static IMessage[] getBlockMessages(IMessage completeMessage, int maxByteToSend)
		{
			// Returns the original object for a message that fits, and new Message objects for one
			// that is split.
			List<IMessage> listCommandExecuteIcon = null;
			// A message with no INFO, or one whose whole serialized form fits in the buffer, is
			// returned unchanged as a single element array.
			if ( completeMessage.FieldINFO == null || completeMessage.ToByteArray().Length <= maxByteToSend)
			{ 
				listCommandExecuteIcon = new List<IMessage>(); 
				listCommandExecuteIcon.Add(completeMessage); 
				return listCommandExecuteIcon.ToArray(); 
			}
			
			//Calculate message component
			int preMessage		= FT_LENGHT + ((IParse)completeMessage).FieldFC.Length + PD_LENGHT + FCS_LENGHT;
			
			// A buffer no larger than the overhead leaves no room for INFO and would make the
			// slice size zero or negative in the division below.
			if (!(maxByteToSend > preMessage)) throw new Exception( "It's impossible to send message for the buffer = " + maxByteToSend.ToString() + ". The buffer can not equal or smaller of 10 byte."); 
			
			int infoLenght = completeMessage.FieldINFO.Length;
			
			// The comparison is strict, so an INFO exactly one slice long still goes through
			// splitting and comes out as one block with the block PD layout.
			if (infoLenght < maxByteToSend - preMessage) // not block message
			{
				listCommandExecuteIcon = new List<IMessage>();
				listCommandExecuteIcon.Add(completeMessage);
				return listCommandExecuteIcon.ToArray();
			}
			//Check the persistent flag
			byte radix = ((IParse)completeMessage).FieldPD[0];
			
			//Divide the INFO field in many byte
			int remainder = 0;
			// The INFO field is cut into slices of at most maxByteToSend minus the fixed frame
			// bytes. For example, 25 INFO bytes with a 20 byte buffer and a 1 byte FC give a 10
			// byte frame overhead, so the slice is 10 bytes: 2 full slices, remainder 5, and 3
			// blocks in all.
			int msg_quot = Math.DivRem(infoLenght, maxByteToSend - preMessage, out remainder); 
			int[] info_length = null;
			
			if (remainder > 0) { msg_quot = msg_quot + 1;  }
			
			info_length = new int[msg_quot];
			for (int i = 0; i < msg_quot - 1 ;i++)
					info_length[i] = (maxByteToSend - preMessage);
			// The last block holds the remainder, or a full slice when the INFO length divides
			// exactly. With 25 INFO bytes and 10 byte slices the block lengths are 10, 10 and 5.
			if (remainder > 0)  info_length[msg_quot - 1] = remainder; else info_length[msg_quot - 1] = (maxByteToSend - preMessage);
			
			//Create the vector of ExecuteIcon message
			
			listCommandExecuteIcon = new List<IMessage>(msg_quot);

			//Fill the vector
			//Info source first byte index
			for (int fst = 0, i = 0; i < msg_quot; i++)
			{
				Message m = new Message();
				m.FieldFT = ((IParse)completeMessage).FieldFT;
				// Every block shares the same FC array instance as the original message, not a
				// copy of it.
				m.FieldFC = ((IParse)completeMessage).FieldFC;
				// A block PD is always 5 bytes: flag, a two byte big endian block counter and a
				// two byte big endian INFO length. This matches the PD_LENGHT used in the overhead
				// sum.
				m.FieldPD = new byte[5];
				//Set the persistent MSB bit flag and last flag bit
				m.FieldPD[0] = (byte) (0x10 + radix);
				// The block counter goes down from msg_quot to 1, so the block carrying 1 is the
				// final one and the receiver can tell how many blocks are still to come.
				int length = msg_quot - i;
				m.FieldPD[1] = (byte) (length >> 8); // Blocks to send
				m.FieldPD[2] = (byte) length; // Blocks to send
				//PDLENGTH
				m.FieldPD[3] = (byte) (info_length[i] >> 8);
				m.FieldPD[4] = (byte) info_length[i];
				//INFO
				m.FieldINFO = new byte[info_length[i]];
				//Fill the info buffer
				for (int j = 0; j < info_length[i] ; j++ )
				{
					// fst runs across all blocks, so each block continues from where the previous
					// one stopped in the source INFO.
					m.FieldINFO[j] = completeMessage.FieldINFO[fst];
					fst++;
				}
				// The FCS is computed only after FT, FC, PD and INFO are all set, because it
				// covers the finished block.
				m.CalculateFCS();
				listCommandExecuteIcon.Add(m);
			}
			return listCommandExecuteIcon.ToArray();
		}
	}
}
