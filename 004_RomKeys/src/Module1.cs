using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace RomKeys
{
	// Module
	internal static class Module1
	{
		// Fields
		private static DranebexFunctions dranebex = new DranebexFunctions();

		// Methods
		[STAThread]
		public static void Main()
		{
			int command = 0;
			// Arguments are matched case-insensitively and unknown ones are ignored; if several
			// are recognized, the last one wins. Command 0 means none matched.
			foreach( string argument in My.MyProject.Application.CommandLineArgs )
			{
				string texto = argument.ToUpperInvariant();
				switch( texto )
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
			// The folder is created only when neither the result file nor the folder exists, so
			// later writes into it have a target.
			if( !File.Exists( resultFolder + @"\RomKeysResult.txt" ) && !Directory.Exists( resultFolder ) )
			{
				Directory.CreateDirectory(resultFolder);
			}
			// Because of short-circuiting, the device is waited for only when a command was
			// recognized.
			if( ( command != 0 ) && dranebex.waitForRomDevice() )
			{
				ushort[] testWriteKeyValue;
				switch( command )
				{
					case 1:
						{
							testWriteKeyValue = new ushort[1];
							ushort keyLength = 0;
							// The array is passed by ref and keyLength receives the number of
							// words read; the loop below relies on the array holding at least that
							// many entries.
							dranebex.testEngineReadKey( 0x299, ref testWriteKeyValue, ref keyLength );
							string testStr = "";
							if( keyLength != 0 )
							{
								int lastIndex = keyLength - 1;
								int index = 0;
								while( index <= lastIndex )
								{
									testStr = testStr + testWriteKeyValue[index].ToString( "X4" ) + " ";
									index++;
								}
								// This drops the trailing space and ends the line; for example,
								// words 0x0102 and 0x0A0B give "0102 0A0B\r\n".
								testStr = testStr.Remove( testStr.Length - 1, 1 ) + "\r\n";
							}
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", testStr );
							break;
						}
					case 2:
						{
							testWriteKeyValue = new ushort[1];
							ushort keyLength = 0;
							dranebex.testEngineReadKey( 0x29a, ref testWriteKeyValue, ref keyLength );
							string testStr = "";
							if( keyLength != 0 )
							{
								int lastIndex = keyLength - 1;
								int index = 0;
								while( index <= lastIndex )
								{
									testStr = testStr + testWriteKeyValue[index].ToString( "X4" ) + " ";
									index++;
								}
								testStr = testStr.Remove( testStr.Length - 1, 1 ) + "\r\n";
							}
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", testStr );
							break;
						}
					case 3:
						{
							// This differs from the A2DP_OFF value only in its last word.
							testWriteKeyValue = new ushort[] { 0x9330, 0x2c40, 0x9e7, 0x917, 0x3e40, 0x1619 };
							dranebex.testEngineWriteKey( 0x299, testWriteKeyValue );
							// Write commands leave the result file empty, so no earlier read
							// output remains in it.
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 4:
						{
							testWriteKeyValue = new ushort[] { 0x9330, 0x2c40, 0x9e7, 0x917, 0x3e40, 0x16f9 };
							dranebex.testEngineWriteKey( 0x299, testWriteKeyValue );
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 5:
						{
							// The three RIDABKG values differ only in their second and thirtieth
							// words.
							testWriteKeyValue = new ushort[] { 0x1000, 0xc0b, 0x1000, 0x100f, 0x3104, 0x302, 0x4204, 0x403, 0x5304, 0x504, 0x6404, 0x605, 0x7504, 0x706, 0x8604, 0x807, 0x9704, 0x908, 0xa804, 0xa09, 0xb904, 0xb0a, 0xca04, 0xc0b, 0xdb04, 0xd0c, 0xec04, 0xe0d, 0xfe00, 0xc0b, 0xfe00, 0x100f };
							dranebex.testEngineWriteKey( 0x29a, testWriteKeyValue );
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 6:
						{
							testWriteKeyValue = new ushort[] { 0x1000, 0x908, 0x1000, 0x100f, 0x3104, 0x302, 0x4204, 0x403, 0x5304, 0x504, 0x6404, 0x605, 0x7504, 0x706, 0x8604, 0x807, 0x9704, 0x908, 0xa804, 0xa09, 0xb904, 0xb0a, 0xca04, 0xc0b, 0xdb04, 0xd0c, 0xec04, 0xe0d, 0xfe00, 0x908, 0xfe00, 0x100f };
							dranebex.testEngineWriteKey( 0x29a, testWriteKeyValue );
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 7:
						{
							testWriteKeyValue = new ushort[] { 0x1000, 0x100f, 0x1000, 0x100f, 0x3104, 0x302, 0x4204, 0x403, 0x5304, 0x504, 0x6404, 0x605, 0x7504, 0x706, 0x8604, 0x807, 0x9704, 0x908, 0xa804, 0xa09, 0xb904, 0xb0a, 0xca04, 0xc0b, 0xdb04, 0xd0c, 0xec04, 0xe0d, 0xfe00, 0x100f, 0xfe00, 0x100f };
							dranebex.testEngineWriteKey( 0x29a, testWriteKeyValue );
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", "" );
							break;
						}
					case 8:
						{
							testWriteKeyValue = new ushort[1];
							ushort keyLength = 0;
							dranebex.testEngineReadKey( 0x108, ref testWriteKeyValue, ref keyLength );
							string testStr = "";
							string romVersion = "";
							if( keyLength != 0 )
							{
								int lastIndex = keyLength - 1;
								int index = 0;
								while( index <= lastIndex )
								{
									testStr = testStr + testWriteKeyValue[index].ToString( "X4" ) + " ";
									index++;
								}
								testStr = testStr.Remove( testStr.Length - 1, 1 ) + "\r\n";
                                char[] separator = new char[] { ' ' };
								foreach( string word in testStr.Split( separator ) )
								{
									// Each word is four hex digits, and the low byte's character
									// comes before the high byte's. For example, "3130" adds
									// character 0x30 and then character 0x31.
									romVersion = (romVersion + Conversions.ToString( Strings.Chr( Convert.ToInt16( word.Substring( 2, 2 ), 0x10 ) ) ) + Conversions.ToString(Strings.Chr(Convert.ToInt16(word.Substring(0, 2), 0x10))));
								}
							}
							File.WriteAllText( resultFolder + @"\RomKeysResult.txt", romVersion );
							break;
						}
				}
				// Disconnect runs only on the path where the device wait succeeded.
				dranebex.testEngineDisconnect();
			}
			// The exit code is always 0, whether or not a command ran.
			Environment.Exit( 0 );
		}
	}
}
