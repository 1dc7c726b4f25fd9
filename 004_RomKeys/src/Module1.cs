/*
 * Runs one key operation on an attached device, chosen by a command-line word, and reports the
 * result through a text file in the user's local application data folder. Main maps the arguments
 * to a command number, makes sure the output folder exists, waits for the device, then reads or
 * writes a single key through the shared DranebexFunctions instance and disconnects. Read commands
 * write the key as text, and write commands leave an empty result file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.VisualBasic;

namespace RomKeys
{
	internal static class Module1
	{
		/// <summary>
		/// The one instance used for waiting, key access and disconnecting, so those calls share
		/// whatever connection state it holds.
		/// </summary>
		private static DranebexFunctions dranebex = new DranebexFunctions();

		[STAThread]
		public static void Main()
		{
			// Stays 0 when no argument matches, and then the device is never touched. Unknown
			// arguments are ignored, and with several matches the last one wins.
			int command = 0;
			foreach( string argument in My.MyProject.Application.CommandLineArgs )
			{
				switch( argument.ToUpperInvariant() )
				{
					case "READ_A2DP":
						command = 1;
						break;
					case "READ_RIDABKG":
						command = 2;
						break;
					case "A2DP_ON":
						command = 3;
						break;
					case "A2DP_OFF":
						command = 4;
						break;
					case "RIDABKG_30":
						command = 5;
						break;
					case "RIDABKG_60":
						command = 6;
						break;
					case "RIDABKG_NONE":
						command = 7;
						break;
					case "READ_ROMVERSION":
						command = 8;
						break;
				}
			}
			string resultFolder = Environment.GetFolderPath( Environment.SpecialFolder.LocalApplicationData ) + @"\Midland\BtUpdaterPro";
			// Creates the folder only when neither it nor the result file exists, because
			// File.WriteAllText does not create missing directories.
			if( !File.Exists( resultFolder + @"\RomKeysResult.txt" ) && !Directory.Exists( resultFolder ) )
			{
				Directory.CreateDirectory(resultFolder);
			}
			// Keys are accessed only when a command was given and waitForRomDevice returned true.
			// Otherwise no result file is written.
			if( ( command != 0 ) && dranebex.waitForRomDevice() )
			{
				ushort[] keyValue;
				switch( command )
				{
					case 1:
						{
							// A one-element placeholder passed by ref. The read call can replace
							// the array, and keyLength gives the count of valid words.
							keyValue = new ushort[1];
							ushort keyLength = 0;
							dranebex.testEngineReadKey( DranebexFunctions.USR15, ref keyValue, ref keyLength );
							string keyText = "";
							if( keyLength != 0 )
							{
								for( int index = 0; index < keyLength; index++ )
								{
									keyText = keyText + keyValue[index].ToString( "X4" ) + " ";
								}
								// Drops the trailing space and ends with CRLF, so words 0x9330 and
								// 0x2C40 become "9330 2C40\r\n". With keyLength 0 the file is left
								// empty.
								keyText = keyText.Remove( keyText.Length - 1, 1 ) + "\r\n";
							}
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", keyText );
							break;
						}
					case 2:
						{
							keyValue = new ushort[1];
							ushort keyLength = 0;
							dranebex.testEngineReadKey( DranebexFunctions.USR16, ref keyValue, ref keyLength );
							string keyText = "";
							if( keyLength != 0 )
							{
								for( int index = 0; index < keyLength; index++ )
								{
									keyText = keyText + keyValue[index].ToString( "X4" ) + " ";
								}
								keyText = keyText.Remove( keyText.Length - 1, 1 ) + "\r\n";
							}
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", keyText );
							break;
						}
					case 3:
						{
							keyValue = new ushort[] { 0x9330, 0x2c40, 0x9e7, 0x917, 0x3e40, 0x1619 };
							dranebex.testEngineWriteKey( DranebexFunctions.USR15, keyValue );
							// Overwrites any earlier read result, so no stale key text stays in
							// the file after a write.
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 4:
						{
							// Differs from the ON table only in its last word.
							keyValue = new ushort[] { 0x9330, 0x2c40, 0x9e7, 0x917, 0x3e40, 0x16f9 };
							dranebex.testEngineWriteKey( DranebexFunctions.USR15, keyValue );
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 5:
						{
							// The three USR16 tables differ only in their second and thirtieth
							// words.
							keyValue = new ushort[] { 0x1000, 0xc0b, 0x1000, 0x100f, 0x3104, 0x302, 0x4204, 0x403, 0x5304, 0x504, 0x6404, 0x605, 0x7504, 0x706, 0x8604, 0x807, 0x9704, 0x908, 0xa804, 0xa09, 0xb904, 0xb0a, 0xca04, 0xc0b, 0xdb04, 0xd0c, 0xec04, 0xe0d, 0xfe00, 0xc0b, 0xfe00, 0x100f };
							dranebex.testEngineWriteKey( DranebexFunctions.USR16, keyValue );
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 6:
						{
							keyValue = new ushort[] { 0x1000, 0x908, 0x1000, 0x100f, 0x3104, 0x302, 0x4204, 0x403, 0x5304, 0x504, 0x6404, 0x605, 0x7504, 0x706, 0x8604, 0x807, 0x9704, 0x908, 0xa804, 0xa09, 0xb904, 0xb0a, 0xca04, 0xc0b, 0xdb04, 0xd0c, 0xec04, 0xe0d, 0xfe00, 0x908, 0xfe00, 0x100f };
							dranebex.testEngineWriteKey( DranebexFunctions.USR16, keyValue );
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 7:
						{
							keyValue = new ushort[] { 0x1000, 0x100f, 0x1000, 0x100f, 0x3104, 0x302, 0x4204, 0x403, 0x5304, 0x504, 0x6404, 0x605, 0x7504, 0x706, 0x8604, 0x807, 0x9704, 0x908, 0xa804, 0xa09, 0xb904, 0xb0a, 0xca04, 0xc0b, 0xdb04, 0xd0c, 0xec04, 0xe0d, 0xfe00, 0x100f, 0xfe00, 0x100f };
							dranebex.testEngineWriteKey( DranebexFunctions.USR16, keyValue );
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 8:
						{
							keyValue = new ushort[1];
							ushort keyLength = 0;
							dranebex.testEngineReadKey( DranebexFunctions.FRIENDLY_NAME, ref keyValue, ref keyLength );
							string keyText = "";
							string romVersion = "";
							if( keyLength != 0 )
							{
								for( int index = 0; index < keyLength; index++ )
								{
									keyText = keyText + keyValue[index].ToString( "X4" ) + " ";
								}
								keyText = keyText.Remove( keyText.Length - 1, 1 ) + "\r\n";
								// The last piece still ends in CRLF, but only its first four
								// characters are read.
								foreach( string word in keyText.Split( ' ' ) )
								{
									// Puts the low byte before the high byte, so word 0x3156 gives
									// 'V' then '1'.
									romVersion = romVersion + Strings.Chr( Convert.ToInt16( word.Substring( 2, 2 ), 16 ) ) + Strings.Chr( Convert.ToInt16( word.Substring( 0, 2 ), 16 ) );
								}
							}
							// Unlike the other reads, this result has no line ending.
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", romVersion );
							break;
						}
				}
				dranebex.testEngineDisconnect();
			}
			// The exit code is 0 whether or not a command ran or the device was found.
			Environment.Exit( 0 );
		}
	}
}
