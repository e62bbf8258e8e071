/*
 * Fixed set of connection kinds, each a shared instance holding the name used for it in a sap-nwbc
 * URL. The private constructor keeps other code from creating further kinds. ToString and
 * NameAsInSapNwbcUrl return that name exactly as stored, and the stored names differ in case, for
 * example "ABAP" and "portal".
 */
namespace dramevel.nw.nwbc.remoting.implementation
{
	using System;
	using System.Runtime.InteropServices;

	[Serializable, ComVisible(true)]
	public class ConnectionType
	{
		public static ConnectionType Abap = new ConnectionType("ABAP");
		public static ConnectionType Portal = new ConnectionType("portal");
		public static ConnectionType Fiori = new ConnectionType("FIORI");
		public static ConnectionType Abap_Without_Login = new ConnectionType("ABAP_WITHOUT_LOGIN");
		public static ConnectionType Portal_Without_Login = new ConnectionType("PORTAL_WITHOUT_LOGIN");
		private string _sapNwbcName;

		private ConnectionType(string nameAsInSapNwbcUrl)
		{
			this._sapNwbcName = nameAsInSapNwbcUrl;
		}

		public string NameAsInSapNwbcUrl =>
			this._sapNwbcName;

		public override string ToString() => 
			this._sapNwbcName;
	}
}
