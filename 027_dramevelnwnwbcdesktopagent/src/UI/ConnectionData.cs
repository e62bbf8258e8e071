using System;
using System.Security;

using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.api.ui;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.desktopagent.UI
{
  /// <summary>
  /// This class represents the data we keep for each connection
  /// The nwbc configuration connection data is separate as nwbc configuration mainly as to be read-only
  /// </summary>
  public class ConnectionData : IComparable<ConnectionData>
    {
        private string _url;

        /// <summary>
        /// The connection Name, if it was created by the Admin, this is the ID, otherwise the name given to the connection by the user.
        /// </summary>
        public string Name
        {
            get;
            set;
        }

        /// <summary>
        /// The connection (ABAP or Portal) URL.
        /// When the URL is set, port, protocol, path and host are updated according to the URL.
        /// When port, client, ... are modified, the URL isn't updated.
        /// </summary>
        public string Url
        {
            // On a parse failure only the raw string is stored; Port, Protocol, Path and Host keep
            // whatever values they had before.
            get
            {
              return _url;
            }
            set
            {
                _url = value;
                Uri uri = null;
                // The Uri constructor throws on null, empty or relative strings, so any of these
                // leaves the parts unchanged instead of failing the setter.
                try
                {
                    uri = new Uri(_url);
                }
                catch (Exception e)
                {
                    DebugUtil.IgnoreException(e, "No valid URL: " + _url);
                }
                if (uri != null)
                {
                    Port = uri.Port.ToString();
                    Protocol = uri.Scheme;
                    // AbsolutePath has no query or fragment and is "/" when the URL has no path.
                    Path = uri.AbsolutePath;
                    Host = uri.Host;
                }
            }
        }

        /// <summary>
        /// The server of the connection as shown to the user.
        /// It provides the connection URL.
        /// </summary>
        public string Server
        {
            // Server is the stored URL itself, so it changes with Url but not with edits to Host
            // or Port.
            get
            {
              return _url;
            }
        }

        /// <summary>
        /// The connection type (type: E for ABAP or J for Portal)
        /// </summary>
        public string Type
        {
            get;
            set;
        }

        /// <summary>
        /// An additional info to be given to preset the SAP client
        /// </summary>
        public string Client
        {
            get;
            set;
        }

        /// <summary>
        /// An additional info to be given to preset the login language
        /// </summary>
        public string Language
        {
            get;
            set;
        }

        /// <summary>
        /// An additional info to be given to preset the login user
        /// </summary>
        public string User
        {
            get;
            set;
        }

        /// <summary>
        /// Signals if this connection data is used for the opened connection
        /// </summary>
        public bool IsActiveConnection
        {
            get;
            set;
        }

        /// <summary>
        /// Short description of the connection
        /// </summary>
        public string Description
        {
            get;
            set;
        }

        /// <summary>
        /// The connection port
        /// </summary>
        public string Port
        {
            get;
            set;
        }

        /// <summary>
        /// The connection url path
        /// </summary>
        public string Path
        {
            get;
            set;
        }

        /// <summary>
        /// The connection url protocol
        /// </summary>
        public string Protocol
        {
            get;
            set;
        }

        /// <summary>
        /// The connection url host
        /// </summary>
        public string Host
        {
            get;
            set;
        }

        /// <summary>
        /// Flag indicating if the connection was created by an admin (only in proxy scenario)
        /// </summary>
        public bool CreatedByAdmin
        {
            get;
            set;
        }

        /// <summary>
        /// Indicating if the connection may be modified by the current user
        /// </summary>
        public bool IsReadOnly
        {
            get;
            set;
        }

        /// <summary>
        /// The internal connection unique ID (admin ID or GUID)
        /// </summary>
        public string Id
        {
            get;
            set;
        }


        /// <summary>
        /// Creates a string representation of this connection data.
        /// </summary>
        /// <returns>
        /// A string representation of the connection data.
        /// </returns>
        public override string ToString()
        {
            // Null parts are concatenated as empty, so the result still has both separating
            // spaces.
            return Name + " " + Description + " " + Server;
        }

        /// <summary>
        /// The sort order
        /// </summary>
        /// <param name="other">Other connection data to compare to</param>
        /// <returns>
        /// An index compared to the other connection given
        /// </returns>
        public int CompareTo(ConnectionData other)
        {
            // Orders by Name with the current culture; a null Name on this instance throws, while
            // a null on the other side sorts first.
            return Name.CompareTo(other.Name);
        }
    }
}
