// Stand-in for Windows' WMI (System.Management), whose Mono build throws NotImplementedException.
// It answers "SELECT * FROM Win32_PnPEntity WHERE DeviceID like '<pattern>%'" from devices.txt of
// the bench folder named by DRANEBEX_BENCH: one "DeviceID Status ChipName" line a device.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

namespace System.Management
{
	public class ManagementException : Exception
	{
		public ManagementException( string message ) : base( message ) { }
	}

	public class ManagementObject
	{
		private readonly Dictionary<string, object> properties;

		internal ManagementObject( Dictionary<string, object> properties )
		{
			this.properties = properties;
		}

		public object this[string propertyName]
		{
			get
			{
				if( !properties.ContainsKey( propertyName ) )
					throw new ManagementException( "Not found" );
				return properties[propertyName];
			}
		}

		public override string ToString()
		{
			return "Win32_PnPEntity.DeviceID=\"" + properties["DeviceID"] + "\"";
		}
	}

	public class ManagementObjectCollection : List<ManagementObject>, IDisposable
	{
		public void Dispose() { }
	}

	public class ManagementObjectSearcher : IDisposable
	{
		private readonly string query;

		/// <summary>
		/// The scope argument is ignored, whereas real WMI queries the namespace it names; every
		/// query here reads devices.txt.
		/// </summary>
		public ManagementObjectSearcher( string scope, string query )
		{
			this.query = query;
		}

		public ManagementObjectCollection Get()
		{
			Match match = Regex.Match( query, @"^SELECT \* FROM Win32_PnPEntity WHERE DeviceID like '(.*)%'$", RegexOptions.IgnoreCase );
			if( !match.Success )
				throw new ManagementException( "Invalid query" );
			// In a WQL string "\\" is one backslash.
			string prefix = match.Groups[1].Value.Replace( @"\\", @"\" );
			ManagementObjectCollection result = new ManagementObjectCollection();
			string bench = Environment.GetEnvironmentVariable( "DRANEBEX_BENCH" );
			string devices = Path.Combine( bench ?? "", "devices.txt" );
			if( string.IsNullOrEmpty( bench ) || !File.Exists( devices ) )
				return result;
			foreach( string line in File.ReadAllLines( devices ) )
			{
				string[] fields = line.Split( new[] { ' ' }, 3 );
				if( fields.Length == 3 && fields[0].StartsWith( prefix, StringComparison.OrdinalIgnoreCase ) )
					result.Add( new ManagementObject( new Dictionary<string, object> { { "DeviceID", fields[0] }, { "Status", fields[1] } } ) );
			}
			return result;
		}

		public void Dispose() { }
	}
}
