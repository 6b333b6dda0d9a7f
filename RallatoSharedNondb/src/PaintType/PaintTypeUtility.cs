/*
 * Packs a folder of PNG images into a data file of size-banded records plus a serialized Hashtable
 * index, and reads single images back as bitmaps. WriteAllData sorts the file names with
 * KeyComparer, turns each name into an index key through PopulateKeyStruct, writes the bytes as a
 * record at a running offset and at the end serializes the index. ReadData turns a tooth number,
 * paint type code and surface masks into the same kind of key through PopulateReadKey, which
 * deserializes the index through IndexBinder, then reads the record at the stored offset. The code
 * tables and the temporary file list are static and are only set by the Instance getter, so it
 * must be read before any other member is used.
 */
#region USING DIRECTIVES

using System;
using System.Collections;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows.Forms;
using Rallato.Common.Mouth;

#endregion

namespace Rallato.Shared.Nondb.PaintType
{
	#region DOCUMENTATION

	/// <summary>
	/// Summary for PaintTypeUtility.
	/// </summary>

	#endregion

	#region PaintTypeUtility

	public class PaintTypeUtility
	{
		/// <summary>
		/// Used with TrimEnd, which strips any trailing run of these four characters rather than
		/// one ".PNG" suffix, so after upper-casing every P, N, G or dot at the very end of the
		/// name is removed.
		/// </summary>
		private char[] PNGchars = new char[] { '.', 'P', 'N', 'G' };
		/// <summary>
		/// Single shared instance, created lazily by Instance; volatile so the unlocked null check
		/// sees a fully published value.
		/// </summary>
		private static volatile PaintTypeUtility m_instance;
		private static object m_syncroot = new object();

		/// <summary>
		/// Message of the exception ReadData throws when PopulateReadKey finds no index entry.
		/// </summary>
		private static string m_dataNotFound = "data not found";

		// max bytes of each form of the data
		private const int _1K = 1000;
		/// <summary>
		/// Bands are decimal thousands, not multiples of 1024; WriteAllData picks the layout whose
		/// band holds the image size, e.g. a 3500-byte image is over _3K and within _4K, so it goes
		/// into RecordLayout_4K, and anything over _37K gets no record.
		/// </summary>
		private const int _3K = 3000;
		private const int _4K = 4000;
		private const int _5K = 5000;
		private const int _7K = 7000;
		private const int _8K = 8000;
		private const int _15K = 15000;
		private const int _17K = 17000;
		private const int _18K = 18000;
		private const int _19K = 19000;
		private const int _20K = 20000;
		private const int _21K = 21000;
		private const int _22K = 22000;
		private const int _23K = 23000;
		private const int _24K = 24000;
		private const int _25K = 25000;
		private const int _26K = 26000;
		private const int _27K = 27000;
		private const int _35K = 35000;
		private const int _37K = 37000;
		/// <summary>
		/// Gets an instance of PaintTypeUtility.
		/// <returns> PaintTypeUtility Instance</returns>
		/// </summary>
		public static PaintTypeUtility Instance
		{
			// Double-checked locking: the volatile field lets the first check skip the lock once
			// set, and the second check stops two threads that both saw null from each creating an
			// instance. The field is set last, so a thread that skips the lock finds the tables set.
			get
			{
				if (m_instance == null)
				{
					lock(m_syncroot)
					{
						if (m_instance == null)
						{
							m_mCodes = MODCodes.Instance;
							m_tCodes = TeethCodes.Instance;
							m_pCodes = PaintTypeCodes.Instance;
							// The temporary file list is created only here, so AddBitmap,
							// RemoveBitmap and RemoveTempFiles hit a null list if Instance has
							// never been read.
							m_temporaryBitmaps = new ArrayList();
							m_instance = new PaintTypeUtility();
						}
					}
				}
				return m_instance;
			}
		}// Instance

		//
		// Internal class to sort png filenames properly. Handling digits embedded in strings.
		//
		internal class KeyComparer : IComparer
		{
			#region IComparer Members
			/// <summary>
			/// Orders file names so embedded numbers sort by value, e.g. "PIT2" before "PIT10". The
			/// two strings are walked in step: letters compare case-insensitively, other non-digits
			/// compare by character code, digit runs compare as numbers through CompareNum, and at
			/// a mixed position a non-letter sorts before a letter and a digit sorts before a
			/// non-digit.
			/// </summary>
			public int Compare(object ps1, object ps2)
			{
				string s1 = (string)ps1;
				string s2 = (string)ps2;

				// Handle nulls
				if (s1 == null && s2 == null )
					return 0;
				// Null sorts before any string, and an empty string before any non-empty one.
				if (s1 == null)
					return -1;
				if (s2 == null)
					return 1;
				// Handle empties
				if (s1.Equals(string.Empty) && s2.Equals(string.Empty))
					return 0;
				if (s1.Equals(string.Empty))
					return -1;
				if (s2.Equals(string.Empty))
					return 1;
				
				// Only the first characters are checked here; names starting with punctuation or a
				// space sort ahead of all others, e.g. "_A" before "0".
				bool isLetterOrDigit1 = Char.IsLetterOrDigit(s1, 0);
				bool isLetterOrDigit2 = Char.IsLetterOrDigit(s2, 0);
				if (isLetterOrDigit1 && !isLetterOrDigit2)
					return 1; // if s1 starts with letter or digit and s2 doesn't, s2 jumps to the head of the line.
				if (!isLetterOrDigit1 && isLetterOrDigit2)
					return -1; // if s2 starts with letter or digit and s1 doesn't, s1 jumps to the head of the line.

				// Both indices advance together; CompareNum leaves each index on the last digit of
				// its run, so the shared increment below steps past the whole run, e.g. "A12B" and
				// "A12C" next compare 'B' with 'C'.
				int i1 = 0;
				int i2 = 0;
				int result = 0;
				do 
				{
					bool isDigit1 = Char.IsDigit(s1, i1);
					bool isDigit2 = Char.IsDigit(s2, i2);

					if (!isDigit1 && !isDigit2)
					{
						bool isLetter1 = Char.IsLetter(s1, i1);
						bool isLetter2 = Char.IsLetter(s2, i2);
						// True when both are letters or both are neither letter nor digit; a
						// letter paired with a non-letter is decided in the else branch.
						if (isLetter1 && isLetter2 || (!isLetter1 && !isLetter2))
						{
							// we now compare chars or strings
							if (isLetter1 && isLetter2)
							{
								// Lower-casing makes 'a' and 'A' tie and puts 'b' after 'A'; a tie
								// here keeps the loop going to the next character.
								result = Char.ToLower(s1[i1]).CompareTo(Char.ToLower(s2[i2]));
							}		
							else
							{
								// Punctuation and other symbols compare by UTF-16 code, e.g. ','
								// (44) sorts before '_' (95).
								result = s1[i1].CompareTo(s2[i2]);
							}
						
							// if these letters are equal, keep going till we find ones that aren't equal
							if (result != 0)
							{
								return result;
							}
						}
						else 
						{
							// since s1[i1] - s2[i2] are letter/nonletter pair. one of them jumps to the head of the line.
							if (!isLetter1 && isLetter2)
								return -1; // s1 starts with non-letters, and s2 starts with letters. So move s1 to the head of the line.
							if (isLetter1 && !isLetter2)
								return 1; // s1 starts with letters, and s2 starts with non-letters. So move s2 to the head of the line.
						}
					}
					else if (isDigit1 && isDigit2)
					{
						// both are numbers. compare them as integers
						result = CompareNum(s1, ref i1, s2, ref i2);

						// has a non-zero value so return it
						if (result != 0)
							return result;
					}
					else 
					{
						// since s1[i1] - s2[i2] are num/non-num pair. One of them jumps to the head of the line.
						if (isDigit1) 
							return -1; // s1 starts with digits, and s2 starts with non-digits. So move s1 to the head of the line.
						if (isDigit2)
							return 1;  // s1 starts with non-digits, and s2 starts with digits. So move s2 to the head of the line.
					}

					i1++;
					i2++;

					// A name that is a prefix of the other sorts first, and equal names return 0
					// only when both run out together.
					if ((i1 >= s1.Length) && (i2 >= s2.Length))
					{
						return 0; // e.g. "a" & "a"
					}
					else if (i1 >= s1.Length)// e.g. "a" & "ab"
					{
						return -1; 
					}
					else if (i2 >= s2.Length) // e.g. "ab" & "a"
					{
						return 1;
					}
				} 
				while (i2 < s2.Length);
				return -1;
			}
			/// <summary>
			/// Compares the digit runs starting at i1 and i2 by value without parsing, so runs
			/// longer than any integer type still work. Leading zeros are skipped for the value
			/// test: fewer significant digits means smaller, equal counts compare digit by digit,
			/// and equal values are ordered by total run length, the longer zero-padded run first,
			/// e.g. "9" before "10" and "07" before "7".
			/// </summary>
			private static int CompareNum(string s1, ref int i1, string s2, ref int i2)
			{
				int nzStart1 = i1, nzStart2 = i2; // nz = non zero
				int end1 = i1, end2 = i2;

				ScanNumEnd(s1, i1, ref end1, ref nzStart1);
				ScanNumEnd(s2, i2, ref end2, ref nzStart2);
				// Each index is moved to the last digit of its run so the caller's increment lands
				// on the first character after it.
				int start1 = i1; i1 = end1 - 1;
				int start2 = i2; i2 = end2 - 1;

				// Significant-digit counts; an all-zero run such as "000" has length 0 and so
				// sorts before any non-zero number.
				int nzLength1 = end1 - nzStart1;
				int nzLength2 = end2 - nzStart2;

				// shorter number can not be bigger
				if (nzLength1 < nzLength2) 
					return -1;
				else if (nzLength1 > nzLength2)
					return 1;

				// numbers with same length can be compared as ASCII strings
				int j = nzStart1;
				int k = nzStart2;
				// The counts are equal here, so k stays inside s2's run while j walks s1's run up
				// to its last digit.
				while (j <= i1) 
				{
					int result = s1[j].CompareTo(s2[k]);
					if (result != 0)
						return result;
					j++;k++;
				}
			
				// Same value: the tie goes to leading zeros, e.g. "0012" (4 digits) against "12"
				// (2 digits) returns -1.
				int fullLength1 = end1 - start1;
				int fullLength2 = end2 - start2;
				if (fullLength1 == fullLength2)
					return 0;
				else if (fullLength1 > fullLength2)
					return -1;
				else
					return 1;
			}
			/// <summary>
			/// Sets end to the index just past the digit run beginning at start, and nzStart to its
			/// first non-zero digit, or to end when every digit is zero; e.g. "x0042y" from start 1
			/// gives nzStart 3 and end 5. It is only called where start holds a digit.
			/// </summary>
			private static void ScanNumEnd(string s, int start, ref int end, ref int nzStart)
			{
				nzStart = start;
				end = start;
				bool countZeros = true;

				while (Char.IsDigit(s, end))
				{
					if (countZeros)
					{
						if (s[end].Equals('0'))
							nzStart++;
						else
							countZeros = false;
					}
					end++;
					// Char.IsDigit(s, end) throws once end reaches the string length, so the scan
					// stops here for a run at the end of the string.
					if (end >= s.Length)
						return;
				}
			}
			#endregion
		}

		//
		// Restricts the index file to the types it is written with.
		//
		internal sealed class IndexBinder : SerializationBinder
		{
			/// <summary>
			/// Called for each type named in the index stream during deserialization. A type
			/// resolves only when its assembly's simple name matches that of object,
			/// RecordLayout.IndexKey or EPaint2DSurfMaskFlags and the name is found in that
			/// assembly; from the core library only Hashtable and object[] are accepted. Any other
			/// name throws SerializationException, which PopulateReadKey passes on.
			/// </summary>
			public override Type BindToType(string assemblyName, string typeName)
			{
				// Only the simple name is compared, so a differing version, culture or public key
				// token in the stream does not block binding.
				string simpleName = new System.Reflection.AssemblyName(assemblyName).Name;
				Type[] anchors = new Type[] { typeof(object), typeof(RecordLayout.IndexKey), typeof(EPaint2DSurfMaskFlags) };
				foreach (Type anchor in anchors)
				{
					if (anchor.Assembly.GetName().Name != simpleName)
						continue;
					// break rather than continue: a core-library type other than the two allowed
					// ends the search at once and reaches the throw.
					if (anchor == typeof(object) && typeName != typeof(Hashtable).FullName && typeName != typeof(object[]).FullName)
						break;
					// throwOnError false yields null for an unknown name, so the next anchor can
					// be tried.
					Type type = anchor.Assembly.GetType(typeName, false);
					if (type != null)
						return type;
				}
				throw new SerializationException("Unexpected type in paint type index: " + typeName);
			}
		}

		/// <summary>
		/// These code tables are shared by all instances and filled by the Instance getter;
		/// PopulateKeyStruct and PopulateReadKey convert enum members to the stored int codes
		/// through them.
		/// </summary>
		public static volatile MODCodes m_mCodes;
		public static volatile TeethCodes m_tCodes;
		public static volatile PaintTypeCodes m_pCodes;
		/// <summary>
		/// Paths registered by AddBitmap and deleted by RemoveTempFiles.
		/// </summary>
		private static volatile ArrayList m_temporaryBitmaps;

		#region Private_Methods

		/// <summary>
		/// Populates indexKey, IndexValue structs
		/// <param name="filename">Filename to populate.</param>
		/// <param name="indexKey">indexKey to populate.</param>
		/// <returns>True if file was able to be referenced</returns>
		/// </summary>
		private bool PopulateKeyStruct(string filename, ref RecordLayout.IndexKey indexKey, ref RecordLayout.IndexValue indexValue)
		{
			// Builds an index key from a PNG path whose extension the caller has trimmed; the
			// folder is cut off here at the last slash or backslash. The name holds
			// comma-separated fields: a tooth field of "PRIM" or "PERM", a position and an
			// optional style joined by '_', then the paint type, then surface groups joined by
			// '-'. For example "PERM_BACK,FRACTURED,MO-D" gives the tooth1 code, ptFractured, and
			// mod1 and mod2 built from "MO" and "D". False means the name is not recognised and
			// WriteAllData skips the image.
			int start = filename.LastIndexOfAny(new char[] { '\\', '/' }) + 1;
			int strLength = (filename.Length) - start;
			string fName = filename.Substring(start,strLength);

			string[] nameFields = fName.Split(',');
			string toothField = nameFields[0];
			string[] tooth = toothField.Split('_');
			// Read before any check, so a name with fewer than three comma-separated fields throws
			// IndexOutOfRangeException rather than returning false.
			string modifierField = nameFields[2];
			string[] modifiers = modifierField.Split('-');

			// Each position maps to one representative tooth code shared by all images of that
			// group; PopulateReadKey maps real tooth numbers onto the same codes. A tooth field of
			// only "PRIM" or "PERM" throws at tooth[1].
			switch(tooth[0])
			{
				case "PRIM":
					switch(tooth[1])
					{
						case "BACK":
							indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothA];
							break;
						case "FRONT":
							indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
							break;
						case "LEFT":
							indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothM];
							break;
						case "RIGHT":
							indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothR];
							break;
						default:
							return false;
					}
				break;
				case "PERM":
					switch(tooth[1])
				{
					case "BACK":
						indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
						break;
					case "MIDDLE":
						indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth4];
						break;
					case "FRONT":
						indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
						break;
					case "LOWER":
						indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth17];
						break;
					case "LEFT":
						indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth20];
						break;
					case "RIGHT":
						indexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth30];
						break;
					default:
						return false;
				}
				break;
				default:
					return false;
			}

			string paintType = nameFields[1];
			
			// The tests are substring matches run in order, so a name that contains a shorter one
			// must come first: "34CROWNHATCHED" and "34CROWNOUTLINE" are tested before "34CROWN",
			// and all three before "CROWNHATCHED", which they also contain.
			if (paintType.IndexOf("SURFACERESTORATION", 0) > -1)
			{
				// Surface restorations take their style from the third '_' part of the tooth
				// field, e.g. "PRIM_BACK_DOT" gives ptSurfaceRestorationDot; a tooth field with
				// only two parts throws here.
				switch(tooth[2])
				{
					case "SOLID":
						indexKey.painttype = (int)m_pCodes[EPaintType.ptSurfaceRestorationSolid];
						break;
					case "DOT":
						indexKey.painttype = (int)m_pCodes[EPaintType.ptSurfaceRestorationDot];
						break;
					case "HATCHED":
						indexKey.painttype = (int)m_pCodes[EPaintType.ptSurfaceRestorationHatched];
						break;
					default:
						return false;
				}
				
			}else if (paintType.IndexOf("FRACTURED", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptFractured];
			}else if (paintType.IndexOf("NONFUNCTIONAL", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptNonFunction];
			}else if (paintType.IndexOf("UNERUPTED", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptUnerupted];
			}else if (paintType.IndexOf("DRIFTINGMESIAL", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptDriftingMesial];
			}else if (paintType.IndexOf("DRIFTINGDISTAL", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptDriftingDistal];
			}else if (paintType.IndexOf("34CROWNHATCHED", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptCrown34Hatched];
			}else if (paintType.IndexOf("34CROWNOUTLINE", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptCrown34Outline];
			}else if (paintType.IndexOf("34CROWN", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptCrown34];
			}else if (paintType.IndexOf("SEALANT", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptSealant];
			}else if (paintType.IndexOf("CROWNHATCHED", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptCrownHatched];
			}else if (paintType.IndexOf("CROWNSOLID", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptCrownSolid];
			}else if (paintType.IndexOf("EXTRACTION", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptExtraction];
			}else if (paintType.IndexOf("ABRASION", 0) > -1)
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptAbrasion];
			}else if (paintType.IndexOf("INLAYDOTTED", 0) > -1)
				{
					indexKey.painttype = (int)m_pCodes[EPaintType.ptInlayDotted];
				}else if (paintType.IndexOf("INLAYHATCHED", 0) > -1)
					{
						indexKey.painttype = (int)m_pCodes[EPaintType.ptInlayHatched];
					}else if (paintType.IndexOf("INLAYSOLID", 0) > -1)
							{
								indexKey.painttype = (int)m_pCodes[EPaintType.ptInlaySolid];
							}else if(IsPitOrCusp(paintType))
							{
								// Pit and cusp names get ptNone only as a marker; the pit branch
								// below replaces it with ptSurfaceRestorationSolid.
								indexKey.painttype = (int)m_pCodes[EPaintType.ptNone];
							}else
								return false;

			// Decides which field the pit test reads: for the ptNone marker the paint type field
			// where the pit name was found, otherwise the surface field, so a pit or cusp name in
			// the third field also takes the pit branch and overrides the paint type chosen above.
			if (indexKey.painttype == (int)m_pCodes[EPaintType.ptNone])
			{
				// Do not consider third element as part of the paint type, it may contain a pit# or cusp#
				paintType = nameFields[1];
			}else
			{
				paintType = nameFields[2];
			}
			
			if (!IsPitOrCusp(paintType))
			{
				// Only the first three groups are stored, in mod1 to mod3; further groups are
				// parsed and dropped, and an empty group, as in "M--D", leaves its slot unchanged.
				for (int i = 0; i < modifiers.Length; i++)
				{
					string modifier = modifiers[i];
					EPaint2DSurfMaskFlags modifierFlags = 0;
					if(modifier.Length > 0)
					{
						char[] individualMasks = modifier.Substring(0, modifier.Length).ToCharArray();
						// Keeps only letters of the group that also appear in
						// MODCodesData.GetAllSurfaceMasks, in that list's order; the lookup
						// compares boxed values, so it matches only if that list holds char
						// values, as the cast to char[] below also needs. Repeated letters do no
						// harm because the flags are OR'ed.
						ArrayList allMasks = MODCodesData.GetAllSurfaceMasks();
						ArrayList partialMasks = new ArrayList(individualMasks);
						ArrayList validMasks = new ArrayList();
						for (int j = 0; j < allMasks.Count; j ++)
						{
							if(partialMasks.IndexOf(allMasks[j]) >= 0)
							{
								validMasks.Add(allMasks[j]);
							}
						}

						Array arrValidMasks = validMasks.ToArray(typeof(char));

						foreach (char mod in (char[])arrValidMasks)
						{
							// 'E' and 'N' are accepted but add no flag, and any other character
							// falls through, so a group made only of such letters stores 0.
							switch (mod)
							{
								case 'E':
									break;
								case 'N':
									break;
								case 'M':
									modifierFlags |= EPaint2DSurfMaskFlags.paint2dsrMesial;
									break;
								case 'O':
									modifierFlags |= EPaint2DSurfMaskFlags.paint2dsrOcclusal;
									break;
								case 'D':
									modifierFlags |= EPaint2DSurfMaskFlags.paint2dsrDistal;
									break;
								case 'L':
									modifierFlags |= EPaint2DSurfMaskFlags.paint2dsrLingual;
									break;
								case 'F':
									modifierFlags |= EPaint2DSurfMaskFlags.paint2dsrFaciallab;
									break;
								case '5' :
									modifierFlags |= EPaint2DSurfMaskFlags.paint2dsrS;
									break;
							}
						}
						// The group's position, not its letters, decides which of mod1, mod2 and
						// mod3 receives the flags, e.g. "D" in "MO-D" lands in mod2.
						switch (i)
						{
							case 0:
								indexKey.mod1 = modifierFlags;
								break;
							case 1:
								indexKey.mod2 = modifierFlags;
								break;
							case 2:
								indexKey.mod3 = modifierFlags;
								break;
						}					
					}
				}
			}
			else //assume solid pit cusp:
			{
				indexKey.painttype = (int)m_pCodes[EPaintType.ptSurfaceRestorationSolid];	// ptSurfaceSolid = 40
				// The first matching name wins and sets one flag in mod1, keeping any bits already
				// there; mod2 and mod3 stay as they were. Cusp names are tested before pit names,
				// and pits from 6 down to 1.
				if (paintType.IndexOf("DISTOLINGUALCUSP", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrCuspDistoLngl; // 0x800 = 2048
				}
				else if (paintType.IndexOf("DISTOBUCCALCUSP", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrCuspDistoFcl; // 0x400 = 1024
				}
				else if (paintType.IndexOf("MESIOLINGUALCUSP", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrCuspMesioLngl; // 0x200 = 512
				}
				else if (paintType.IndexOf("MESIOBUCCALCUSP", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrCuspMesioFcl; // 0x100 = 256
				}
				else if (paintType.IndexOf("PIT6", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrPit6; // 0x80 = 128
				}
				else if (paintType.IndexOf("PIT5", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrPit5; // 0x8000 = 32768
				}
				else if (paintType.IndexOf("PIT4", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrPit4; // 0x2000 = 8192
				}
				else if (paintType.IndexOf("PIT3", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrPit3; // 0x4000 = 16384
				}
				else if (paintType.IndexOf("PIT2", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrPit2; // 0x1000 = 4096
				}
				else if (paintType.IndexOf("PIT1", 0) > -1)
				{
					indexKey.mod1 = indexKey.mod1 | EPaint2DSurfMaskFlags.paint2dsrPit1; // 0x40 = 64
				}
			}

			return true;
		}// PopulateKeyStruct
		/// <summary>
		/// Looks up the index value for a tooth, paint type and surface masks.
		/// <param name="tooth">Tooth number.</param>
		/// <param name="painttype">Paint type.</param>
		/// <param name="indexValue">indexValue to populate.</param>
		/// <returns>True if the index holds an entry for the key</returns>
		/// </summary>
		private bool PopulateReadKey(short tooth, int painttype, 
			EPaint2DSurfMaskFlags sr1, EPaint2DSurfMaskFlags sr2, EPaint2DSurfMaskFlags sr3, 
			ref RecordLayout.IndexValue indexValue)
		{
			RecordLayout.IndexKey newIndexKey = new RecordLayout.IndexKey();
			// The whole index file is opened and deserialized on every lookup; FileShare.None
			// makes another open of the same file fail while this one is held.
			Stream stream = new FileStream(GetInstallDir() + @"PaintTypesBitmap.idx", 
				FileMode.Open,FileAccess.Read,FileShare.None);
			Hashtable paintTypeDI;
			BinaryFormatter binFormatter = new BinaryFormatter();
			// With this binder, any type in the stream that IndexBinder does not accept makes
			// Deserialize throw.
			binFormatter.Binder = new IndexBinder();
			try
			{
				paintTypeDI = (Hashtable)binFormatter.Deserialize(stream);
			}
			catch(SerializationException ex)
			{
				// Rethrows with the original stack; the finally block still closes the stream
				// whether or not deserialization succeeds.
				throw;
			}
			finally
			{
				stream.Close();
			}

			// Numbers 1 to 32 and 33 to 52 are each folded onto the representative tooth code that
			// PopulateKeyStruct stores for their image group, e.g. tooth 14 uses the tooth1 code
			// and tooth 35 the toothC code; any other number returns false before the paint type
			// is looked at.
			switch (tooth)
			{
				case 33: // PRIM_BACK
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothA];
					break;
				case 34: // PRIM_BACK
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothA];
					break;
				case 35: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 36: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 37: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 38: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 39: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 40: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 41: // PRIM_BACK
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothA];
					break;
				case 42: // PRIM_BACK
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothA];
					break;
				case 43: // PRIM_BACK
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothA];
					break;
				case 44: // PRIM_BACK
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothA];
					break;
				case 45: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 46: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 47: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 48: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 49: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 50: // PRIM_FRONT
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothC];
					break;
				case 51: // PRIM_BACK
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothA];
					break;
				case 1: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 2: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 3: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 4: // PERM_BACK MIDDLE
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth4];
					break;
				case 5: // PERM_BACK MIDDLE
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth4];
					break;
				case 6: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 7: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 8: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 9: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 10: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 11: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 12: // PERM_BACK MIDDLE
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth4];
					break;
				case 13: // PERM_BACK MIDDLE
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth4];
					break;
				case 14: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 15: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 16: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 17: // PERM_LOWER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth17];
					break;
				case 18: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 19: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 20: // PERM_BACK MIDDLE
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth4];
					break;
				case 21: // PERM_BACK MIDDLE
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth4];
					break;
				case 22: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 23: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 24: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 25: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 26: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 27: // PERM_FRONT UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth6];
					break;
				case 28: // PERM_BACK MIDDLE
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth4];
					break;
				case 29: // PERM_BACK MIDDLE
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth4];
					break;
				case 30: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 31: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 32: // PERM_BACK UPPER
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
					break;
				case 52: // PRIM_BACK
					newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothA];
					break;
				default:
					return false;
			}

			// switch painttype
			switch (painttype)
			{
				// Cases are raw paint type codes, named by their comments, mapped to the code
				// table; an unknown code becomes ptNone rather than returning false.
				case 1: // undefined
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptUndefined];
					break;
				case 40: // SurfaceSolid
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptSurfaceRestorationSolid];
					break;
				case 41: // SurfaceHatched
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptSurfaceRestorationHatched];
					break;
				case 42: // SurfaceDot
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptSurfaceRestorationDot];
					break;
				case 36: // Fractured
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptFractured];
					break;
				case 33: // NonFunction
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptNonFunction];
					break;
				case 30: // Unerupted
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptUnerupted];
					break;
				case 26: // DriftingMesial
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptDriftingMesial];
					break;
				case 25: // DriftingDistal
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptDriftingDistal];
					break;
				case 12: // Crown34Hatched
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptCrown34Hatched];
					break;
				case 13: // Crown34Outline
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptCrown34Outline];
					break;
				case 11: // Crown34
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptCrown34];
					break;
				case 6: // Sealent
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptSealant];
					// For sealants the tooth code chosen above is replaced: teeth from tooth1 to
					// tooth8 or tooth17 to tooth24 use the tooth20 image and the rest of tooth1 to
					// tooth32 use tooth30, while otherwise teeth from A to E or K to O use toothR
					// and the rest toothM. The raw tooth number is compared directly with the
					// table codes.
					if (tooth >= (int)m_tCodes[ERallatoToothNumber.tooth1] && 
						tooth <= (int)m_tCodes[ERallatoToothNumber.tooth32])
					{
						if (tooth >= (int)m_tCodes[ERallatoToothNumber.tooth1] && 
							tooth <= (int)m_tCodes[ERallatoToothNumber.tooth8]
							|| tooth >= (int)m_tCodes[ERallatoToothNumber.tooth17] && 
							tooth <= (int)m_tCodes[ERallatoToothNumber.tooth24])
						{
							newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth20];
						}
						else
						{
							newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth30];
						}
					}
					else
					{
						if (tooth >= (int)m_tCodes[ERallatoToothNumber.toothA] && 
							tooth <= (int)m_tCodes[ERallatoToothNumber.toothE]
							|| tooth >= (int)m_tCodes[ERallatoToothNumber.toothK] && 
							tooth <= (int)m_tCodes[ERallatoToothNumber.toothO])
						{
							newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothR];
						}
						else
						{
							newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.toothM];
						}
					}
					break;
				case 8: // CrownHatched
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptCrownHatched];
					break;
				case 7: // CrownSolid
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptCrownSolid];
					break;
				case 27: // Extraction
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptExtraction];
					break;
				case 43: // Abrasion
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptAbrasion];
					break;
				case 44: // InlayDotted
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptInlayDotted];
					break;
				case 45: // InlayHatched
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptInlayHatched];
					break;
				case 46: // InlaySolid
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptInlaySolid];
				break;
				default:
					newIndexKey.painttype = (int)m_pCodes[EPaintType.ptNone];
				break;
			}

			// The masks are copied as given, so the lookup finds an entry only if they equal, bit
			// for bit, the masks PopulateKeyStruct stored.
			newIndexKey.mod1 = sr1;		// modifier 1
			newIndexKey.mod2 = sr2;		// modifier 2
			newIndexKey.mod3 = sr3;		// modifier 3

			// 0x8000 held in a 16-bit value and widened arrives as -32768; replacing it with the
			// Pit5 flag lets it match the key written for PIT5 names.
			if ((int)sr1 == short.MinValue)
			{ // 0x8000 sign-extended
				newIndexKey.mod1 = EPaint2DSurfMaskFlags.paint2dsrPit5;
			}
			// Hashtable returns null for a missing key, matching on IndexKey's Equals and
			// GetHashCode.
			object o = paintTypeDI[newIndexKey];
			// Tooth 17 falls back to the PERM_BACK image where no PERM_LOWER one was stored.
			if (o == null && newIndexKey.teethno == (int)m_tCodes[ERallatoToothNumber.tooth17])
			{
				newIndexKey.teethno = (int)m_tCodes[ERallatoToothNumber.tooth1];
				o = paintTypeDI[newIndexKey];
			}
			if (o == null)
			{
				return false;
			}
			else
			{
				indexValue = (RecordLayout.IndexValue)o;
				return true;
			}
		}

		/// <summary>
		/// Adds index object to index Hashtable
		/// <param name="iKey">Key to add.</param>
		/// <param name="iValue">Struct with key.</param>
		/// <param name="paintTypeDI">Hashtable to add struct to</param>
		/// <returns>none</returns>
		/// </summary>
		private void AddIndexRecord(RecordLayout.IndexKey iKey, RecordLayout.IndexValue iValue, 
			ref Hashtable paintTypeDI)
		{
			// Hashtable.Add throws ArgumentException for a key already present, so two PNG names
			// that parse to the same key stop WriteAllData.
			paintTypeDI.Add(iKey, iValue);
		}

		/// <summary>
		/// Returns if pit or cusp.
		/// <param name="paintType">Paint type</param>
		/// <returns>Returns if pit or cusp</returns>
		/// </summary>
		private bool IsPitOrCusp(string paintType)
		{
			// Case-sensitive substring tests, so callers pass upper-case text; a name such as
			// "PIT12" also counts because it contains "PIT1".
			if (paintType.IndexOf("DISTOLINGUALCUSP", 0) > -1 ||
				paintType.IndexOf("DISTOBUCCALCUSP", 0) > -1 ||
				paintType.IndexOf("MESIOLINGUALCUSP", 0) > -1 ||
				paintType.IndexOf("MESIOBUCCALCUSP", 0) > -1 ||
				paintType.IndexOf("PIT6", 0) > -1 ||
				paintType.IndexOf("PIT5", 0) > -1 ||
				paintType.IndexOf("PIT4", 0) > -1 ||
				paintType.IndexOf("PIT3", 0) > -1 ||
				paintType.IndexOf("PIT2", 0) > -1 ||
				paintType.IndexOf("PIT1", 0) > -1)
				{
					return true;
				}

			return false;
		}

		/// <summary>
		/// Gets installed directory.
		/// <returns>String--Installed directory / C:\MmfFiles</returns>
		/// </summary>
		private string GetInstallDir()
		{ 
			//Get registry value for pelnero path
			string installDir = RegFuncs.GetPelneroExePath();
			//if directory path doesn't exist, default to "c:\MmfFiles\"
			if(installDir.Length == 0)
			{
				// Fallback when RegFuncs.GetPelneroExePath returns an empty string. The result is
				// joined to file names by plain concatenation, so it must end with a path
				// separator; the folder is created if missing, on every call.
				installDir = @"c:\MmfFiles\";
			}
			//if directory is not there, create it
			if (!Directory.Exists(installDir))
			{
				Directory.CreateDirectory(installDir);
			}

			return installDir;
		}

		/// <summary>
		/// Removes file from array list.
		/// <param name="file">file to remove.</param>
		/// <returns>none</returns>
		/// </summary>
		private void RemoveBitmap(string file)
		{
			// ArrayList.Remove drops only the first equal entry and does nothing if the path is
			// absent.
			m_temporaryBitmaps.Remove(file);
		}

		#endregion Private_Methods
		
		#region Public_Methods

		/// <summary>
		/// Builds index and data based on PNG files.
		/// <returns>none</returns>
		/// </summary>
		public void WriteAllData(string sourceFolder)
		{
			// Streams
			Stream dataStream = new FileStream(GetInstallDir() + @"PaintTypesBitmap.dat", 
				FileMode.Create,FileAccess.Write,FileShare.None);
			// Both outputs are created or truncated before the source folder is read, so an
			// exception partway leaves a partial data file and an empty index file.
			Stream indexStream = new FileStream(GetInstallDir() + @"PaintTypesBitmap.idx", 
				FileMode.Create,FileAccess.Write,FileShare.None);
			Hashtable paintTypeDI = new Hashtable();
			
			// recNo is the 1-based number of the record being written; offSet is the byte position
			// where the next record starts, the sum of ObjectSize over records written so far,
			// e.g. a first record with ObjectSize 4000 puts the second at offset 4000.
			uint recNo = 0;
			uint offSet = 0;
			// dataStream is written through each record's Write call, not through binWriter.
			// binWriter is only closed at the end.
			BinaryWriter binWriter = new BinaryWriter(dataStream, System.Text.Encoding.Default);

			if (dataStream == null)
				throw new Exception ("Cannot call write on closed PaintTypeUtility.Write()");

			// Read all file names
			string[] files = Directory.GetFiles(sourceFolder);
			// Sort filename using IComparer
			Array.Sort(files, new KeyComparer());
			// Traverse all files of the directory
			for (int x = 0; x < files.Length; x++)
			{
				// EndsWith is case-sensitive here, so files ending in ".PNG" are skipped.
				if (files[x].EndsWith(".png"))
				{
					// Open
					Stream stream = new FileStream(files[x], FileMode.Open, FileAccess.Read);
					BinaryReader binReader = new BinaryReader(stream);
					binReader.BaseStream.Seek(0, SeekOrigin.Begin);
					int bytesCopied = 0;
					int chunkSize = 1024;
					// The buffer is sized from the stream length and filled in 1024-byte chunks
					// until ReadBytes returns an empty array.
					byte[] outBuf = new Byte[binReader.BaseStream.Length];
					while (true)
					{
						byte[] inBuf = binReader.ReadBytes(chunkSize);
						if (inBuf.Length <= 0)
							break;
						Array.Copy(inBuf, 0, outBuf, bytesCopied, inBuf.Length);
						bytesCopied += inBuf.Length;
					}
					// Build Index
					RecordLayout.IndexKey newIndexKey = new RecordLayout.IndexKey();
					RecordLayout.IndexValue newIndexValue = new RecordLayout.IndexValue();
					// Only images that fit a record slot (1 to 37000 bytes) get an index entry.
					if (outBuf.Length > 0 && outBuf.Length <= _37K &&
						PopulateKeyStruct(files[x].ToUpper().TrimEnd(PNGchars), ref newIndexKey, ref newIndexValue))
					{
						// filesize is the image's own byte count, which ReadData later passes to
						// the reader together with the offset.
						newIndexValue.filesize = outBuf.Length;
						// Write Data & Index
						recNo++;
						// offSet is still 0 for the first record, so both branches store the
						// running offset.
						if (recNo == 1)
						{
							newIndexValue.offset = 0;
						}
						else
						{
							newIndexValue.offset = (int)offSet;
						}
						// Add index object to Hashtable
						AddIndexRecord(newIndexKey, newIndexValue, ref paintTypeDI);

						// Exactly one band matches, because the check above already limits the
						// image to 1 to 37000 bytes; e.g. 3500 bytes selects RecordLayout_4K. Each
						// branch copies the bytes, numbers the record, advances offSet, stores the
						// new offSet as the pointer to the next record and writes at the offset
						// kept in the index.
						if (binReader.BaseStream.Length > 0 && binReader.BaseStream.Length <= _1K)
						{
							RecordLayout_1K recLayout = new RecordLayout_1K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							// offSet grows by the layout's ObjectSize, not by the image length, so
							// the next record starts after the whole slot.
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _1K && 
								binReader.BaseStream.Length <= _3K)
						{
							RecordLayout_3K recLayout = new RecordLayout_3K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _3K && 
								binReader.BaseStream.Length <= _4K)
						{
							RecordLayout_4K recLayout = new RecordLayout_4K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _4K && 
								binReader.BaseStream.Length <= _5K)
						{
							RecordLayout_5K recLayout = new RecordLayout_5K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _5K && 
								binReader.BaseStream.Length <= _7K)
						{
							RecordLayout_7K recLayout = new RecordLayout_7K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _7K && 
								binReader.BaseStream.Length <= _8K)
						{
							RecordLayout_8K recLayout = new RecordLayout_8K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _8K && 
								binReader.BaseStream.Length <= _15K)
						{
							RecordLayout_15K recLayout = new RecordLayout_15K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _15K && 
								binReader.BaseStream.Length <= _17K)
						{
							RecordLayout_17K recLayout = new RecordLayout_17K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _17K && 
								binReader.BaseStream.Length <= _18K)
						{
							RecordLayout_18K recLayout = new RecordLayout_18K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _18K && 
								binReader.BaseStream.Length <= _19K)
						{
							RecordLayout_19K recLayout = new RecordLayout_19K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _19K && 
								binReader.BaseStream.Length <= _20K)
						{
							RecordLayout_20K recLayout = new RecordLayout_20K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _20K && 
								binReader.BaseStream.Length <= _21K)
						{
							RecordLayout_21K recLayout = new RecordLayout_21K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _21K && 
								binReader.BaseStream.Length <= _22K)
						{
							RecordLayout_22K recLayout = new RecordLayout_22K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _22K && 
								binReader.BaseStream.Length <= _23K)
						{
							RecordLayout_23K recLayout = new RecordLayout_23K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _23K && 
								binReader.BaseStream.Length <= _24K)
						{
							RecordLayout_24K recLayout = new RecordLayout_24K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _24K && 
								binReader.BaseStream.Length <= _25K)
						{
							RecordLayout_25K recLayout = new RecordLayout_25K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _25K && 
								binReader.BaseStream.Length <= _26K)
						{
							RecordLayout_26K recLayout = new RecordLayout_26K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _26K && 
								binReader.BaseStream.Length <= _27K)
						{
							RecordLayout_27K recLayout = new RecordLayout_27K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _27K && 
								binReader.BaseStream.Length <= _35K)
						{
							RecordLayout_35K recLayout = new RecordLayout_35K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}
						else if (binReader.BaseStream.Length > _35K && 
								binReader.BaseStream.Length <= _37K)
						{
							RecordLayout_37K recLayout = new RecordLayout_37K();
							recLayout.CopyBytes(ref outBuf);
							recLayout.Index = recNo;
							recLayout.Length = (uint)outBuf.Length;
							offSet = offSet + recLayout.ObjectSize;
							recLayout.RecToNextPtr = offSet;
							recLayout.Write(dataStream, newIndexValue.offset);
						}

						binReader.Close();
						stream.Close();
					}
				} // endif
			} //endfor

			// The index is serialized after every record is written, without a binder on this
			// side; IndexBinder on the read side must accept every type this Hashtable contains.
			BinaryFormatter binFormatter = new BinaryFormatter();
			try
			{
				binFormatter.Serialize(indexStream, paintTypeDI);
			}
			catch(SerializationException ex)
			{
				throw;
			}
			// Closing the BinaryWriter also closes dataStream; the later Close on it is a second
			// close, which Stream permits.
			binWriter.Close();
			if (dataStream != null)
			{
				dataStream.Close();
			}
			if (indexStream != null)
			{
				indexStream.Close();
			}
		}

		/// <summary>
		/// Gets a bitmap based on arguments.
		/// <returns>Bitmap requested. Throws if not found.</returns>
		/// </summary>
		public System.Drawing.Bitmap ReadData(short tooth, int painttype, 
			EPaint2DSurfMaskFlags sr1, EPaint2DSurfMaskFlags sr2, EPaint2DSurfMaskFlags sr3, 
			ref string file)
		{
			string fileName = "PaintTypesBitmap.dat";

			// Build Index
			RecordLayout.IndexValue newIndexValue = new RecordLayout.IndexValue();
			// PopulateReadKey fills the offset and filesize; false, including for an unknown tooth
			// number, becomes the "data not found" exception before the data file is opened.
			if (!PopulateReadKey(tooth, painttype, sr1, sr2, sr3, ref newIndexValue))
				throw new Exception (m_dataNotFound);

			// A reader is opened, used for one record and closed on every call; the offset and
			// filesize from the index tell it where the record starts and how many image bytes it
			// holds, and file is passed through by reference.
			IRecordLayoutStructReader reader = new RecordLayoutStructReader(GetInstallDir() + fileName);
			reader.Open();
			Bitmap tempBitmap = reader.Read(newIndexValue.offset, newIndexValue.filesize, ref file);
			reader.Close();
			reader.CleanUp();

			return tempBitmap;
		}// ReadData

		/// <summary>
		/// Add file to array list.
		/// <param name="file">file to add.</param>
		/// <returns>none</returns>
		/// </summary>
		public void AddBitmap(string file)
		{
			// Paths are appended as given, with no check for duplicates; RemoveTempFiles deletes
			// them later.
			m_temporaryBitmaps.Add(file);
		}

		/// <summary>
		/// Removes temporary bitmap files added.
		/// <returns>none</returns>
		/// </summary>
		public void RemoveTempFiles()
		{
			string errorMsg = "";
			// Deletes each listed path and the same path with every ".bmp" removed, e.g. "x.bmp"
			// also deletes "x". Each file has its own try, so one failure does not stop the rest,
			// and the list keeps its entries afterwards.
			foreach (string file in m_temporaryBitmaps )
			{
				try
				{
					File.Delete(file);
					File.Delete(file.Replace(".bmp",null));
				}
				catch (Exception ex)
				{
					errorMsg = errorMsg + ex.StackTrace;
				}
			}
		}
		#endregion Public_Methods
	} // PaintTypeUtility
	#endregion 
}// Rallato.Shared.Nondb.PaintType
