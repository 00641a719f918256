using System;
using System.Text.RegularExpressions;
using System.IO;
using System.IO.Ports;
using System.Collections;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml.Serialization;

//Created Namespace to Specifically deal with Norravio and the Hub
namespace Symelor.Wireless.BLayer.WirelessTools
{	
	public class DeviceInfo
	{
		public ushort deviceID;
		public byte   deviceType;
		public byte   pendingMsgs;
		public byte   commStatus;
		public uint   eStatus;
		public System.DateTime   LastComm;
	}

	public class DeviceStatus
	{
		public  uint	hubDate; //contains the BaseTime for most if not all dates
		public  ushort	numDevices;
		public  byte	majorVer;
		public  byte	minorVer;
		public  uint	hubStatus;
		public  DeviceInfo[] arDeviceInfo;
	}
	/// <summary>
	/// 
	/// </summary>
	public class LockStats
	{
		public System.DateTime RegDateTime;
		public ushort deviceID;
		public ushort OfflineCT;
		public ushort PollMissCT;
		public short RSSIHubValue;
		public short LockValue;
	}

	/// <summary>
	/// [Serializable] lets the binary formatter store these fields by name and type. Renaming or
	/// retyping one stops earlier serialized data from reading back; the same holds for
	/// LockXVersion, CAuditData and CAuditRecord.
	/// </summary>
	[Serializable]
	public class LockVersion
	{
		public ushort deviceID;
		public byte   deviceType;
		public byte   lockFWVerYY;
		public byte   lockFWVerMM;
		public byte   lockFWVerDD;
		public byte   lockFWVerREV;
		public byte   lockRFFWVerX;
		public byte   lockRFFWVerY;
		public byte   zbFWVerX;
		public byte   zbFWVerY;
		public byte   zbFWVerZ;
	}

	/***************************************************************************************************/
	[Serializable]
	public class LockXVersion
	{
		//System stuff
		public System.DateTime  ReceivedDateTime;
		public ushort           deviceID;
		public ushort			wakeUpInterval;
		public byte             deviceType;
		public string			sProductStr;
		public byte             lockFWVerYY;
		public byte             lockFWVerMM;
		public byte             lockFWVerDD;
		public byte             lockFWVerREV;
		public byte             bootFWVerYY;
		public byte             bootFWVerMM;
		public byte             bootFWVerDD;
		public byte             bootFWVerREV;
		public byte             lockRFFWVerX;
		public byte             lockRFFWVerY;
		public byte             lockRFbootFWVerX;
		public byte             lockRFbootFWVerY;
		public byte				EmberFWVerX;
		public byte				EmberFWVerY;
		public byte             quantumFWVerYY;
		public byte             quantumFWVerMM;
		public byte             quantumFWVerDD;
		public byte				quantumFWVerREV;
		public byte				ZigbeeDeviceType;
		public SByte			hub2lockRSSI;
		public SByte			lock2hubRSSI;
	}

/***************************************************************************************************/
	public class HubStatsStatus
	{
		public LockStats[] lockStatsData;
		public ushort numDevices;
		public ushort numOfDaysUp;
		public byte numOfHoursUp;
		public byte numOfMinUp;
		public byte numOfSecsUp;
	}
/***************************************************************************************************/
	public class FirmwareStatus
	{
		//the LockVersion is the device versions, not the hub
		public LockVersion[] lockVersionData;
		public uint hubDate;
		public ushort numDevices;
		public byte majorVer;
		public byte minorVer;
	}
/***************************************************************************************************/
	public class FirmwareXStatus
	{
		public LockXVersion[] lockVersionData;
		public uint hubDate;
		public ushort numDevices;
		public byte hubMajorVer;			//AKA Tiny
		public byte hubMinorVer;
		public byte hubAVRMajorVer;			// AKA xPort
		public byte hubAVRMinorVer;
		public byte hubRFBOOTMajorVer;		//AKA RFBoot
		public byte hubRFBOOTMinorVer;
		public byte hubEMBERMajorVer;		//AKA Ember
		public byte hubEMBERMinorVer;
	}

	/***************************************************************************************************/
	[Serializable]
	public class CAuditData
	{
		public int		recCount;
		public uint 	flags;
		public uint  	TransactionID;
		public int		TotalRecords; 
		/// <summary>
		/// the records come out of the hub as a single array of 32 byte CAuditRecords.  The
		/// Items are configured as a 2 byte length, a two byte AssyID, and 28 Byte
		/// fields. on our construction, we will flip the byte order during extract
		/// </summary>
		public CAuditRecord[] records = new CAuditRecord[18];

		/// <summary>
		/// The records array starts with 18 null entries, and each CAuditRecord must be created
		/// before use.
		/// </summary>
		public CAuditData()
		{
		}
	}

	/// <summary>
	///				Watchout for AuditRecords
	/// Default Constructor allocated the byte array and initialized to zero
	/// </summary>
	[Serializable]
	public class CAuditRecord
	{
		/// <summary>
		/// rec starts as 22 zero bytes, and the other fields start at zero.
		/// </summary>
		public byte dumpType;
		public byte len;
		public ushort pointer;
		public byte[] rec = new byte[22];
	}

	//=============// definitions required for hub stats // ==============//

	/// <summary>
	/// this class populates the hub stats which is reporte by the device when the deviceid is
	/// set to 0.  
	/// </summary>
	public class HubStatsInfo
	{
		/// <summary>
		/// HubID stays 0 when no "Norravio ZigBee Hub - n" line is found.
		/// </summary>
		public int		HubID;
		/// <summary>
		/// The uptime fields are set to 0 when no 'Up n days h:m:s' line is found.
		/// </summary>
		public int		NoOfDaysUp;
		public byte 	HoursUp;
		public byte		MinutesUp;
		public byte		SecondsUp;
		public int		EffectiveCT;
		public HubDeviceStatsInfo[] Device;

		//---------------------------------------------------------

		public HubStatsInfo(string mybuf)
		{
			// Device has 32 slots, indexed by ID match number. A 33rd ID line throws on the index,
			// and the catch in ProcessHubInfo ends parsing there.
			Device = new HubDeviceStatsInfo[32];
			ProcessHubInfo(mybuf);	
		}

		//---------------------------------------------------------

		public HubStatsInfo()
		{
			Device = new HubDeviceStatsInfo[32];
		}

		//---------------------------------------------------------

		private void ProcessHubInfo(string mybuf)
		{
			// Any failure ends parsing at that point. Fields and devices already set keep their
			// new values, the rest keep what they held before, and no error reaches the caller.
			try
			{
				//set up the Scanner
				Scanner scn = new Scanner();
				//--------------------------------------------
				// ====> Grab out the HubID
				//Match the line which looks like
				// Norravio ZigBee Hub - 3724
				//--------------------------------------------
				string pattern = @"Norravio ZigBee Hub -[ ][0-9]+";
				Regex rx  = new Regex  (pattern);
				Match Mch = rx.Match(mybuf);
				if (Mch.Success)
				{
					//grab and Process the HUBID
					string sHubID = Mch.Value.Substring(Mch.Value.IndexOf('-')+1);
					// The substring keeps the space after '-', giving " 3724". Convert.ToInt32
					// accepts leading white space, so the result is 3724.
					HubID  = Convert.ToInt32(sHubID);
				}
				else
				{
					HubID = 0;
				}

				//-----------------------------------------------			
				// ====> Grab the HubUp Time
				// Match the hub uptime line which looks like
				// Up     47 days 18:04:03 
				//-----------------------------------------------			
				pattern = @"Up[ ]+[0-9]+[ ]+days[ ]+[0-9]+:[0-9]+:[0-9]+";
				rx  = new Regex  (pattern);
				Mch = rx.Match(mybuf);
				if (Mch.Success)
				{
					//we have a section that looks like 'Up     47 days 18:04:03' in it
					//for hubs reporting prior to 5.90
					//split up the string
					string[] psSplit = System.Text.RegularExpressions.Regex.Split(Mch.Value, @"days");
					object[] oHubUpTime = new object[4];

					if (psSplit.Length == 2)
					{
						//we have something like   '     47 ','18:04:03' to work with
						//Scan the First part
						oHubUpTime[0] = (Int16)0;
						oHubUpTime[1] = (Int16)0;
						oHubUpTime[2] = (Int16)0;
						oHubUpTime[3] = (Int16)0;

						// The Scan result replaces the whole array. "Up {Int16}" makes "Up" group
						// 1 and the number group 2, and only the number is returned.
						oHubUpTime = scn.Scan(psSplit[0],@"Up {Int16}"); 
						if (oHubUpTime[0] != null)
							NoOfDaysUp = Convert.ToInt32(oHubUpTime[0]);
						else
							NoOfDaysUp = 0;

						//trim the Second part
						psSplit[1] = psSplit[1].Trim();
						//convert '18:04:03' to '18 04 03' so that when we split we get three discreet numbers
						psSplit[1] = psSplit[1].Replace(':',' ');
						//do the Scan and assign the returning variables
						oHubUpTime = scn.Scan(psSplit[1],@"{Int16} {Int16} {Int16}"); 
						// The values come back boxed as Int16. A value above 255 makes
						// Convert.ToByte throw, which ends parsing.
						HoursUp	  = Convert.ToByte(oHubUpTime[0]);
						MinutesUp = Convert.ToByte(oHubUpTime[1]);
						SecondsUp = Convert.ToByte(oHubUpTime[2]);
					}
				}
				else
				{
					NoOfDaysUp	= 0;
					HoursUp		= 0;
					MinutesUp	= 0;
					SecondsUp	= 0;
				}
			
				//-------------------------------------------
				// ====> Grab out all the Device Specific Parameters
				//-------------------------------------------
				//-------------------------------------------
				// Get the device Id Line which looks like:
				// ID = 117   node  3 buf 0  <connect>  3 handle 
				//-------------------------------------------
				//------------------------------------------
				//Match collection of n = 'ID =   nnn   node'
				//if there are three, find each and then extract the data
				//after that line up to the next 'ID', since the data collection routine
				//would otherwise bounce from the starting point of the 'ID' to the 
				//next 'ID' whenever the locking node does not return
				//a field
				pattern = @"ID =[ ]+[0-9]+   node";
				rx  = new Regex  (pattern);
				MatchCollection  Mchcol = rx.Matches(mybuf);

				//grab all the stuff for this particular ID node and extract
				EffectiveCT = Mchcol.Count;
				for (int Mcount = 0;Mcount< Mchcol.Count;Mcount++)
				{
					//grab the ID in this particular Match
					string sID = Mchcol[Mcount].Value;
					//convert to grab all non numeric and and delete them
					string sID1 = string.Join(null,System.Text.RegularExpressions.Regex.Split(sID,"[^0-9]+"));

					//Save the starting point in our file for the next Regex operation which will
					//start at this point
					int startindex = Mchcol[Mcount].Index;
					int blocklen = (Mcount + 1 < Mchcol.Count ? Mchcol[Mcount + 1].Index : mybuf.Length) - startindex;

					//-------------------------
					// Parse the following line
					// Reg @ Mon Feb 12 09:10:31 2007
					//-------------------------
					if (Device[Mcount] == null)
						Device[Mcount] = new HubDeviceStatsInfo();
					
					Device[Mcount].DeviceID = Convert.ToInt32(sID1);

					pattern = @"Reg @ [a-zA-Z]+[ ]+[a-zA-Z]+[ ]+[0-9]+[ ]+[0-9]+:[0-9]+:[0-9]+[ ]+[0-9]+";
					rx  = new Regex  (pattern);
					// Each search covers only this device's block, from its ID line up to the next
					// ID line, so a field missing from this block leaves Value empty.
					Match MchRegDt = rx.Match(mybuf,startindex,blocklen);

					//grab the registration values and convert them when here
					string DtTime =  MchRegDt.Value.Substring(MchRegDt.Value.IndexOf('@')+1);
					char[] chTrim = new char[]{' ',':'};
					DtTime = DtTime.TrimStart(chTrim);
					// Splitting on space and colon turns "Mon Feb 12 09:10:31 2007" into Mon, Feb,
					// 12, 09, 10, 31, 2007. Empty parts from a doubled space, such as a padded
					// single-digit day, are dropped.
					string[] strVal = DtTime.Split(chTrim, StringSplitOptions.RemoveEmptyEntries);

					if (strVal.Length == 7)
					{
						int nMon = GetMonth(strVal[1]);

						if (nMon > 0)
							Device[Mcount].RegDateTime = new DateTime(Convert.ToInt32(strVal[6]),nMon,Convert.ToInt32(strVal[2]),Convert.ToInt32(strVal[3]),Convert.ToInt32(strVal[4]),Convert.ToInt32(strVal[5]));
						else
							//just use the system
							Device[Mcount].RegDateTime = System.DateTime.Now;
					}
					else
						//just use the system
						Device[Mcount].RegDateTime = System.DateTime.Now;

					//-------------------------
					// Parse the following line
					// Offline count         0
					//-------------------------
					pattern = @"Offline count[ ]+[0-9]+";
					rx  = new Regex  (pattern);
					Match MchOffCt = rx.Match(mybuf,startindex,blocklen);
					// The first 't' is the last letter of "count", so the rest is the padded
					// number. When the plain form is absent the result is empty, which sends the
					// search to the font-tagged form below.
					string sOffline = MchOffCt.Value.Substring(MchOffCt.Value.IndexOf('t')+1);
					sOffline = sOffline.TrimStart(chTrim);
					if (sOffline.Length == 0)
					{
						// check to see if we are at 593 code base
						pattern = @"Offline count <font size=""4"" color=""magenta"">[0-9]+";
						rx  = new Regex  (pattern);
						MchOffCt = rx.Match(mybuf,startindex,blocklen);
						// The first '>' closes the opening font tag, so for 'Offline count <font
						// size="4" color="magenta">5' the rest is "5".
						sOffline = MchOffCt.Value.Substring(MchOffCt.Value.IndexOf('>')+1);
						sOffline = sOffline.TrimStart(chTrim);
					}
					else
						sOffline = sOffline.TrimStart(chTrim);


					// This is empty when neither form is found in this device's block, which
					// gives 0.
					if (!string.IsNullOrEmpty(sOffline))
						Device[Mcount].OfflineCT = Convert.ToInt32(sOffline);
					else
						Device[Mcount].OfflineCT = 0;

					//-------------------------
					// Parse the following line
					// RSSI  hub      37     in   37   RSSI  lock      35      out  35          
					//-------------------------
					pattern = @"RSSI  hub[ ]+[-,0-9]+";
					rx  = new Regex  (pattern);
					Match MchRSSI = rx.Match(mybuf,startindex,blocklen);
					// The first 'b' ends "hub". The pattern admits a minus sign, so negative
					// readings such as "-37" convert.
					string sRSSIHub = MchRSSI.Value.Substring(MchRSSI.Value.IndexOf('b')+1);
					sRSSIHub = sRSSIHub.TrimStart(chTrim);
					if (!string.IsNullOrEmpty(sRSSIHub))
						Device[Mcount].RSSIHubValue = Convert.ToInt32(sRSSIHub);
					else
						Device[Mcount].RSSIHubValue = 0;

					// This takes the first "lock" followed by spaces and a number in this device's
					// block, which in the sample is the "RSSI  lock      35" field.
					pattern = @"lock[ ]+[-,0-9]+";
					rx  = new Regex  (pattern);
					Match MchLckVal = rx.Match(mybuf,startindex,blocklen);
					string sLock = MchLckVal.Value.Substring(MchLckVal.Value.IndexOf('k')+1);
					sLock = sLock.TrimStart(chTrim);
					if (!string.IsNullOrEmpty(sLock))
						Device[Mcount].LockValue  = Convert.ToInt32(sLock);
					else
						Device[Mcount].LockValue = 0;

					//------------------------
					// Parse the Following line: 
					// 'Poll: Missed    2'
					//-------------------------
					//grab the poll misses 
					pattern = @"Poll: Missed[ ]+[-,0-9]+";
					rx  = new Regex  (pattern);
					Match MchPollMissed = rx.Match(mybuf,startindex,blocklen);

					// The first 'd' ends "Missed", leaving the padded count.
					string sPollMissed  = MchPollMissed.Value.Substring(MchPollMissed.Value.IndexOf('d')+1);
					sPollMissed = sPollMissed.TrimStart(chTrim);
					if (!string.IsNullOrEmpty(sPollMissed))
						Device[Mcount].PollMissedCT = Convert.ToInt32(sPollMissed);
					else
						Device[Mcount].PollMissedCT = 0;
				}
			}
			catch (Exception)
			{
				//just ignore and continue on;
			}
		}

		/// <summary>
		/// Converts a three character string to a month
		/// </summary>
		/// <param name="sMonthName"></param>
		/// <returns></returns>
		private int GetMonth(string sMonthName)
		{
			// Only the exact, case-sensitive three-letter English month names match. Anything else
			// returns -1, and the caller then uses the local current time.
			switch (sMonthName)
			{
				case "Jan": 
					return 1;
				case "Feb":
					return 2;
				case "Mar":
					return 3;
				case "Apr":
					return 4;
				case "May":
					return 5;
				case "Jun":
					return 6;
				case "Jul":
					return 7;
				case "Aug":
					return 8;
				case "Sep":
					return 9;
				case "Oct":
					return 10;
				case "Nov":
					return 11;
				case "Dec":
					return 12;
				default:
					return -1;
			}
		}


		/// <summary>
		/// This routine is used to extract out the hub's major and minor version 
		/// numbers from a string such as:
		/// 'Norravio ZigBee Hub 590'  where the major is 5 and the minor is 90
		/// </summary>
		/// <param name="DBString"></param>
		/// <param name="sMajor"></param>
		/// <param name="sMinor"></param>
		/// <returns></returns>
		static public bool GetHubVersion(string DBString, ref ushort sMajor, ref ushort sMinor)
		{
			try
			{
				//now extract the Hub level
				char[] delimiterChars = {'.'};
				// The string must split on '.' into exactly three parts. The second part is the
				// major, and the first space-delimited word of the third part is the minor, so
				// "v.5.90 rel" gives 5 and 90. A string with no dots returns false.
				string[] words = DBString.Split(delimiterChars);

				if (words.Length == 3)
				{
					//if prior to revison 5.80 we wont get back the correct Decimal points
					//but will get back a string that replicates everything after the decimal
					//counting they '.' as well
					sMajor = Convert.ToUInt16(words[1]);
					// Reusing the array makes the delimiter a space, so any text after the minor
					// number is dropped.
					delimiterChars[0] = ' ';
					string[] words1 = words[2].Split(delimiterChars);
					if (words1.Length > 0)
					{
						sMinor = Convert.ToUInt16(words1[0]);
					}
				}
				else
				{
					//it wasnt a lock version since it wasnt big enough.
					return false;

				}
			}
			catch (Exception)
			{
				//it wasnt a lock version since it wasnt big enough.
				return false;
			}

			return true;

		}



		/// <summary>
		/// This routine is used to process a file containing
		/// Hub Info.
		/// </summary>
		/// <param name="myHubTextFile"></param>
		public void ProcessHubFile(string myHubTextFile)
		{
			//first get the text string
			StreamReader sr = new StreamReader(myHubTextFile);
			// The whole file is read into one string. Failures opening or reading it are not
			// caught here and reach the caller.
			string mybuf = sr.ReadToEnd();
			sr.Close();

			ProcessHubInfo(mybuf);

		}
		//---------------------------------------------------------
		private class Scanner
		{
			/// <summary>
			/// The keys are .NET type names as given by Type.Name, so ReturnPattern and ReturnValue
			/// can look up a target by its runtime type.
			/// </summary>
			protected readonly Hashtable typePatterns;
			//---------------------------------------------------------
			/// <summary>
			/// Contructor laods up a string of expressions.The patterns is used
			/// at runtime to replace the {%%} expressions.
			/// </summary>
			public Scanner()
			{
				typePatterns = new Hashtable();

				typePatterns.Add("String",  @"[\w\d\S]+");
				typePatterns.Add("Int16",   @"-[0-9]+|[0-9]+");
				typePatterns.Add("UInt16",  @"[0-9]+");
				typePatterns.Add("Int32",   @"-[0-9]+|[0-9]+");
				typePatterns.Add("UInt32",  @"[0-9]+");
				typePatterns.Add("Int64",   @"-[0-9]+|[0-9]+");
				typePatterns.Add("UInt64",  @"[0-9]+");
				typePatterns.Add("Single",  @"[-]|[.]|[-.]|[0-9][0-9]*[.]*[0-9]+");
				typePatterns.Add("Double",  @"[-]|[.]|[-.]|[0-9][0-9]*[.]*[0-9]+");
				typePatterns.Add("Boolean", @"true|false");
				typePatterns.Add("Byte",    @"[0-9]{1,3}");
				typePatterns.Add("SByte",   @"-[0-9]{1,3}|[0-9]{1,3}");
				typePatterns.Add("Char",    @"[\w\S]{1}");
				typePatterns.Add("Decimal", @"[-]|[.]|[-.]|[0-9][0-9]*[.]*[0-9]+");
			}


			/// <summary>
			/// This function is used to match a pattern and return back an object
			/// Pass in a format string describes the seach pattern. This string
			/// contains fields delimited by '{' and '}', together with strings 
			/// that match these fields.
			/// </summary>
			/// <param name="text"></param>
			/// <param name="fieldSpecification"></param>
			/// <returns></returns>
			public object[] Scan(string text, string fieldSpecification)
			{		
				object[] objReturns = null;

				try
				{
					ArrayList fieldNumbers = new ArrayList();
					ArrayList fieldTypes   = new ArrayList();
					string pattern     = "";
					MatchCollection  mtc  = null;

					// Remove redundant spaces from the specification
					string specification = fieldSpecification.Trim();
		
					// Add parentheses round each field
					pattern = @"(\S+)";
					// Wrapping every non-space token in parentheses makes each token a capture
					// group, in order, so token i becomes group i+1. For example, "{Int16} {Int16}
					// {Int16}" becomes "({Int16}) ({Int16}) ({Int16})".
					specification = Regex.Replace(specification, pattern, "($1)");

					// Check each field within the format
					pattern = @"(\([\w\d\S]+\))";
					Regex rx  = new Regex  (pattern);
					mtc  = rx.Matches(specification);
					for (int i = 0; i < mtc.Count; i++)
					{
						// Get the format specification for this field
						string field = mtc[i].Groups[1].Captures[0].Value;

						if (field.IndexOf('{') >= 0)
						{
							// i is the token position, which later selects group i+1 of the match.
							fieldNumbers.Add(i);
							pattern = @"\(\{(\w*)\}\)";
							// "({Int16})" reduces to "Int16", the key ReturnValue expects.
							field   = Regex.Replace (field, pattern, "$1");
							fieldTypes.Add(field);
						}
					}

					// Use the generic patterns when making the Regex
					specification = Regex.Replace(specification, @"\{String\}",  (string) typePatterns["String"]);
					specification = Regex.Replace(specification, @"\{Int16\}",   (string) typePatterns["Int16"]);
					specification = Regex.Replace(specification, @"\{UInt16\}",  (string) typePatterns["UInt16"]);
					specification = Regex.Replace(specification, @"\{Int32\}",   (string) typePatterns["Int32"]);
					specification = Regex.Replace(specification, @"\{UInt32\}",  (string) typePatterns["UInt32"]);
					specification = Regex.Replace(specification, @"\{Int64\}",   (string) typePatterns["Int64"]);
					specification = Regex.Replace(specification, @"\{UInt64\}",  (string) typePatterns["UInt64"]);
					specification = Regex.Replace(specification, @"\{Single\}",  (string) typePatterns["Single"]);
					specification = Regex.Replace(specification, @"\{Double\}",  (string) typePatterns["Double"]);
					specification = Regex.Replace(specification, @"\{Boolean\}", (string) typePatterns["Boolean"]);
					specification = Regex.Replace(specification, @"\{Byte\}",    (string) typePatterns["Byte"]);
					specification = Regex.Replace(specification, @"\{SByte\}",   (string) typePatterns["SByte"]);
					specification = Regex.Replace(specification, @"\{Char\}",    (string) typePatterns["Char"]);
					specification = Regex.Replace(specification, @"\{Decimal\}", (string) typePatterns["Decimal"]);		
					// Each whitespace run becomes \s+, so any amount of white space between tokens
					// in the text matches. The backslash stays literal because only '$' is special
					// in a replacement string.
					specification = Regex.Replace(specification,     @"\s+",     @"\s+");
					
					//do Matching
					rx  = new Regex  (specification);
					// Only the first match is used. With no match, mtc[0] throws and the exception
					// is rethrown as ScanExeption.
					mtc  = rx.Matches(text);

					//extract back the types and return them to the user
					int nReturnArrayLength = fieldNumbers.Count;
					// There is one slot per field, in token order. A field that is not extracted
					// stays null.
					objReturns = new object[nReturnArrayLength];

					for (int i = 0; i < nReturnArrayLength; i++)
					{
						int nChangeField      = (int)    fieldNumbers[i];
						string fieldType      = (string) fieldTypes[i];
						//for packing from the external file
						if (nChangeField < mtc[0].Groups.Count) 
						{
							// Extract this field from the original text
							string fieldValue= mtc[0].Groups[nChangeField + 1].Captures[0].Value;
							objReturns[i]= ReturnValue(fieldType, fieldValue);
						}
					}
				}
				catch (Exception ex)
				{
					// Every failure, including a failed Parse, surfaces as ScanExeption with the
					// cause as its inner exception.
					throw new ScanExeption("Scan exception",ex);
				}


				//return the datatypes back
				return objReturns;
			}

			//---------------------------------------------------------
			/// <summary>
			/// This function is used to match a pattern and fill in the targets.
			/// Pass in a format string describes the seach pattern. This string
			/// contains fields delimited by '{' and '}', together with strings 
			/// that match these fields.
			/// </summary>
			/// <param name="text"></param>
			/// <param name="fieldSpecification"></param>
			/// <param name="targets"></param>
			public void Scan(string text, string fieldSpecification, params object[] targets)
			{		
				try
				{
					ArrayList fieldNumbers = new ArrayList();
					string pattern     = "";
					MatchCollection  mtc  = null;

					// Remove redundant spaces from the specification
					string specification = fieldSpecification.Trim();
		
					// Add parentheses round each field
					pattern = @"(\S+)";
					specification = Regex.Replace(specification, pattern, "($1)");

					// Check each field within the format
					pattern = @"(\([\w\d\S]+\))";
					Regex rx  = new Regex  (pattern);
					mtc  = rx.Matches(specification);
					for (int i = 0; i < mtc.Count; i++)
					{
						// Get the format specification for this field
						string field = mtc[i].Groups[1].Captures[0].Value;

						if (field.IndexOf('{') >= 0)
						{
							fieldNumbers.Add(i);
						}
					}

					// Parse the specification, replacing the types with 
					// appropriate Regex constructs
					pattern = @"(\{\S+\})";

					rx  = new Regex  (pattern);
					mtc  = rx.Matches(specification);
					// Fields in this form are written "{0}", "{1}" and so on. Each gets the
					// pattern for the runtime type of the target at the same index, so every
					// target must be a non-null boxed value of the wanted type.
					for (int i = 0; i < targets.Length && i < mtc.Count; i++)
					{
						string replacement = string.Format("${0}", i + 1);
						string regex = "";
						Type targetType = targets[i].GetType();
						regex = ReturnPattern(targetType.Name);
						string replacementStr = @"\{" + i.ToString() + @"\}";			
						specification = Regex.Replace(specification,  replacementStr , regex);
					}
					// Use the generic patterns when making the Regex
					specification = Regex.Replace(specification,     @"\s+",     @"\s+");

					//do Matching
					rx  = new Regex  (specification);
					mtc  = rx.Matches(text);

					//fill in the stuff and send it back
					for (int i=0;i<fieldNumbers.Count;i++)
					{
						int nChangeField  = (int) fieldNumbers[i];
						if (nChangeField < mtc[0].Groups.Count) 
						{
							// Extract this field from the original text
							string fieldValue= mtc[0].Groups[nChangeField + 1].Captures[0].Value;
							Type targetType = targets[i].GetType();
							// Results are written into the targets array. A caller sees them only
							// if it passes its own array, because separate arguments go into a new
							// params array.
							targets[i] = ReturnValue(targetType.Name, fieldValue);
						}
					}
				}
				catch (Exception ex)
				{
					throw new ScanExeption("Scan exception",ex);
				}

			}

			//---------------------------------------------------------
			/// <summary>
			/// This is used to match a Type against a string
			/// </summary>
			/// <param name="typeName"></param>
			/// <param name="sValue"></param>
			/// <returns></returns>
			private object ReturnValue(string typeName, string sValue)
			{
				object objReturn = null;
				// Parsing uses the current culture. A type name not listed here returns null.
				switch (typeName)
				{
					case "String":
						objReturn = sValue;
						break;
					case "Int16":
						objReturn = Int16.Parse(sValue);
						break;
					case "UInt16":
						objReturn = UInt16.Parse(sValue);
						break;
					case "Int32":
						objReturn = Int32.Parse(sValue);
						break;
					case "UInt32":
						objReturn = UInt32.Parse(sValue);
						break;
					case "Int64":
						objReturn = Int64.Parse(sValue);
						break;
					case "UInt64":
						objReturn = UInt64.Parse(sValue);
						break;
					case "Single":
						objReturn = Single.Parse(sValue);
						break;
					case "Double":
						objReturn = Double.Parse(sValue);
						break;
					case "Boolean":
						objReturn = Boolean.Parse(sValue);
						break;
					case "Byte":
						objReturn = Byte.Parse(sValue);
						break;
					case "SByte":
						objReturn = SByte.Parse(sValue);
						break;
					case "Char":
						objReturn = Char.Parse(sValue);
						break;
					case "Decimal":
						objReturn = Decimal.Parse(sValue);
						break;
				}
				return objReturn;
			}

			//---------------------------------------------------------
			/// <summary>
			/// We pass in the typeName and this function returns the pattern
			/// associated with that typeName
			/// </summary>
			/// <param name="typeName"></param>
			/// <returns></returns>
			private string ReturnPattern(string typeName)
			{
				string sReturn ="";
				// A type name not listed here gives an empty pattern, which matches the empty
				// string.
				switch (typeName)
				{
					case "Int16":
						sReturn = (string) typePatterns["Int16"];
						break;
					case "UInt16":
						sReturn = (string) typePatterns["UInt16"];
						break;
					case "Int32":
						sReturn = (string) typePatterns["Int32"];
						break;
					case "UInt32":
						sReturn = (string) typePatterns["UInt32"];
						break;
					case "Int64":
						sReturn = (string) typePatterns["Int64"];
						break;
					case "UInt64":
						sReturn = (string) typePatterns["UInt64"];
						break;
					case "Single":
						sReturn= (string) typePatterns["Single"];
						break;
					case "Double":
						sReturn= (string) typePatterns["Double"];
						break;
					case "Boolean":
						sReturn= (string) typePatterns["Boolean"];
						break;
					case "Byte":
						sReturn= (string) typePatterns["Byte"];
						break;
					case "SByte":
						sReturn= (string) typePatterns["SByte"];
						break;
					case "Char":
						sReturn= (string) typePatterns["Char"];
						break;
					case "Decimal":
						sReturn= (string) typePatterns["Decimal"];
						break;
					case "String":
						sReturn= (string) typePatterns["String"];
						break;
				}
				return sReturn;
			}
			/// <summary>
			/// Writes each match with its groups and captures to the console, followed by each
			/// capture's character codes between angle brackets.
			/// </summary>
			private static void PrintMatches(MatchCollection matches)
			{                
				// Loop through the match collection, retrieving groups and captures in the match,                 
				// along with the index of the first character in the match.                 
				System.Console.WriteLine("===---===---===---===");
				int k = 0;
				System.Console.WriteLine("Match Count = "+matches.Count);
				foreach (Match match in matches)                 
				{                     
					if (match == Match.Empty)                         
						System.Console.WriteLine("Empty match");                     
					System.Console.WriteLine("Match"+ ++k);                     
					for (int i = 0; i < match.Groups.Count; i++)                     
					{                         
						Group group = match.Groups[i];                         
						System.Console.WriteLine("Group" + i + "='" + group + "'");                         
						CaptureCollection cc = group.Captures;                         
						for (int j = 0; j < cc.Count; j++)                         
						{                             
							Capture capture = cc[j];                                                         
							System.Console.Write("Capture" + j + "='" + capture + "',Position=" + capture.Index + "   <");                             
							for (int y=0;y<capture.ToString().Length;y++)                                 
							{                                     
								System.Console.Write((int)(capture.ToString()[y]));                                                                        
							}                                                         
							System.Console.WriteLine(">");                          
						}                 
					}             
				}         
			}//end of PrintMatches
		} //end class Scanner
		//---------------------------------------------------------
		private class ScanExeption: Exception
		{
			/// <summary>
			/// This type is private to HubStatsInfo, so code outside can only catch it as
			/// Exception.
			/// </summary>
			public ScanExeption() : base() 
			{
			}

			public ScanExeption(string message)	: base(message)	
			{
			}

			public ScanExeption(string message, Exception inner) : base(message, inner) 
			{
			}

			public ScanExeption(System.Runtime.Serialization.SerializationInfo info,System.Runtime.Serialization.StreamingContext context) : base(info, context) 
			{
			}
		}//end class ScanExeption
	} //end class HubStatsInfo
	//---------------------------------------------------------
	public class HubDeviceStatsInfo
	{
		public int			DeviceID;
		public System.DateTime RegDateTime;
		public int			OfflineCT;
		public int			PollMissedCT;
		public int			RSSIHubValue;
		public int			LockValue;

	}//end class HubDeviceStatsInfo
}
