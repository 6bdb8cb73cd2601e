using System;
using System.Collections.Generic;
using System.Net;
using CALTALOR;
using Fentafen.Mivolor.Controls.Utils;

namespace Fentafen.Mivolor.Controls.FileManager {
    public abstract class NetworkCredentialDialog {
        public abstract string GetProxyServer();
        public abstract string GetProxyAuthorization(BProxySettings.BLAuthenticationScheme scheme, string realm);
        public abstract string GetNetworkCredentials(string uriPrefix);
    }
    public static class FileManager {
        /// <summary>
        /// Registered with QUAVENIA as its proxy settings. Every authorization request goes to the
        /// dialog, and the parsed answer is cached in CurrentCredentials.
        /// </summary>
        private class FileManagerProxySettings : BProxySettings {
            public string CurrentProxyServer {
                get;
                set;
            }
            public NetworkCredential CurrentCredentials {
                get;
                set;
            }
            public override string GetProxyAuthorization(BProxySettings.BLAuthenticationScheme scheme, string realm) {
                // Cleared first, so a null or unparseable answer leaves no stale credentials from
                // an earlier prompt.
                CurrentCredentials = null;
                string stringOfCredentials;
                stringOfCredentials = _NetworkCredentialDialog.GetProxyAuthorization(scheme, realm);
                if (stringOfCredentials != null) {
                    this.CurrentCredentials = StringToNetworkCredential(stringOfCredentials);
                }
                // The raw string is returned even when it fails to parse, so the caller sees an
                // answer while CurrentCredentials stays null.
                return stringOfCredentials;
            }

            /// <summary>
            /// Asks the dialog on each call, unlike CurrentProxyServer, which holds the value read
            /// when the dialog was assigned.
            /// </summary>
            public override string GetProxyServer() {
                return _NetworkCredentialDialog.GetProxyServer();
            }
            /// <summary>
            /// True whenever the dialog answered, even if the answer did not parse.
            /// </summary>
            internal bool AskCredentialsToTheUser(BProxySettings.BLAuthenticationScheme scheme, string realm) {
                return GetProxyAuthorization(scheme, realm) != null;
            }
        }
        /// <summary>
        /// A single shared instance; the same object is re-registered each time the dialog changes.
        /// </summary>
        private static FileManagerProxySettings _ProxySettings = new FileManagerProxySettings();
        public static BProxySettings BProxySettings {
            get {
                return _ProxySettings;
            }
        }
        private static NetworkCredentialDialog _NetworkCredentialDialog;
        public static NetworkCredentialDialog NetworkCredentialDialog {
            get {
                return _NetworkCredentialDialog;
            }
            // The proxy server is read from the new dialog once, before it is stored. Assigning
            // null keeps the previous server. The settings are re-registered with QUAVENIA on every
            // assignment.
            set {
                if (value != null) {
                    _ProxySettings.CurrentProxyServer = value.GetProxyServer();
                }
                _NetworkCredentialDialog = value;
                QUAVENIA.SetProxySettings(_ProxySettings);
            }
        }
        public static string CurrentProxyServer {
            get {
                return _ProxySettings != null ? _ProxySettings.CurrentProxyServer : null;
            }
        }
        public static NetworkCredential CurrentProxyCredentials {
            get {
                return _ProxySettings != null ? _ProxySettings.CurrentCredentials : null;
            }
        }
        internal static bool AskProxyCredentialsToTheUser(BProxySettings.BLAuthenticationScheme scheme, string realm) {
            return _ProxySettings.AskCredentialsToTheUser(scheme, realm);
        }

        #region Authentication
        static class AuthenticationSettings {
            /// <summary>
            /// Keys are URI prefixes made by GetURIPrefixFromURI; values are the logins used for
            /// URIs that start with that prefix.
            /// </summary>
            public static Dictionary<string, NetworkCredential> AuthenticatedURLs = new Dictionary<string, NetworkCredential>();

            /// <summary>
            /// Returns the first entry whose key is a plain string prefix of the URI, or null when
            /// none match.
            /// </summary>
            public static NetworkCredential GetAuthentication(Uri uri) {
                NetworkCredential networkCredential = null;
                if (AuthenticatedURLs != null) {
                    foreach (KeyValuePair<string, NetworkCredential> item in AuthenticatedURLs) {
                        if (uri.ToString().StartsWith(item.Key)) {
                            networkCredential = item.Value;
                            break;
                        }
                    }
                }
                return networkCredential;
            }
            /// <summary>
            /// Replaces any login already stored for the same prefix.
            /// </summary>
            public static void SetAuthentication(Uri uri, NetworkCredential credentials) {
                string uriPrefix = GetURIPrefixFromURI(uri);
                if (AuthenticatedURLs.ContainsKey(uriPrefix)) {    // If the relative URI exists in the dictionary, remove it
                    AuthenticatedURLs.Remove(uriPrefix);
                }
                AuthenticatedURLs.Add(uriPrefix, credentials);
            }

            /// <summary>
            /// The old entry is removed before asking, so a cancelled or unparseable answer leaves
            /// the prefix with no login and returns false.
            /// </summary>
            internal static bool AskCredentialsToTheUser(Uri uri) {
                string uriPrefix = GetURIPrefixFromURI(uri);
                if (AuthenticatedURLs.ContainsKey(uriPrefix)) {    // If the relative URI exists in the dictionary, remove it (remove old wrong values)
                    AuthenticatedURLs.Remove(uriPrefix);
                }
                string stringOfCredentials = _NetworkCredentialDialog.GetNetworkCredentials(uriPrefix);
                NetworkCredential result = StringToNetworkCredential(stringOfCredentials);
                if (result != null) {
                    AuthenticatedURLs.Add(uriPrefix, result);  // Add it.
                    return true;
                }
                return false;
            }

            private static string GetURIPrefixFromURI(Uri uri) {
                int slashCount = 0;
                int position = 0;
                char c;
                string uriAsString = uri.ToString();
                for (int i = 0; i < uriAsString.Length; i++) {
                    c = uriAsString[i];
                    if (c == '?') {
                        break;
                    } else {
                        if (c == '/') {
                            slashCount++;
                            if (slashCount == 4) {
                                break;
                            }
                        }
                        position++;
                    }
                }
                return uri.ToString().Substring(0, position);
            }
        }
        /// <summary>
        /// The getter builds a new dictionary on each call, with each login turned into its string
        /// form. The setter clears all stored logins and loads the given ones, dropping values that
        /// do not parse.
        /// </summary>
        public static SerializableDictionary<string, string> AuthenticatedURLs {
            get {
                SerializableDictionary<string, string> dic = new SerializableDictionary<string, string>();
                string obj;
                foreach (KeyValuePair<string, NetworkCredential> pair in FileManager.AuthenticationSettings.AuthenticatedURLs) {
                    obj = NetworkCredentialToString(pair.Value);
                    if (obj != null) {
                        dic.Add(pair.Key, obj);
                    }
                }
                return dic;
            }
            set {
                FileManager.AuthenticationSettings.AuthenticatedURLs.Clear();
                NetworkCredential obj;
                foreach (KeyValuePair<string, string> pair in value) {
                    obj = StringToNetworkCredential(pair.Value);
                    if (obj != null) {
                        FileManager.AuthenticationSettings.AuthenticatedURLs.Add(pair.Key, obj);
                    }
                }
            }
        }

        public static void SetAuthentication(Uri uri, NetworkCredential credentials) {
            FileManager.AuthenticationSettings.SetAuthentication(uri, credentials);
        }

        internal static NetworkCredential CurrentAuthenticationCredentialsFor(Uri uri) {
            return FileManager.AuthenticationSettings.GetAuthentication(uri);
        }
        #endregion Authentication
        internal static bool AskNetworkCredentialsToTheUser(Uri _uri) {
            return AuthenticationSettings.AskCredentialsToTheUser(_uri);
        }

        #region User / Pass
        private static NetworkCredential StringToNetworkCredential(string credentials) {
            if (credentials == null) {
                return null;
            }
            string[] temp = credentials.Split(':');
            if (temp.Length == 2) {
                string[] temp2 = temp[0].Split('\\');
                if (temp2.Length == 2) {
                    return new NetworkCredential(temp2[1], temp[1], temp2[0]);
                } else {
                    return new NetworkCredential(temp[0], temp[1]);
                }
            }
            return null;
        }
        /// <summary>
        /// Inverse of StringToNetworkCredential; the domain and backslash are written only when the
        /// domain is non-empty.
        /// </summary>
        private static string NetworkCredentialToString(NetworkCredential credentials) {
            if (credentials.Domain != null && credentials.Domain.Length > 0) {
                return credentials.Domain + "\\" + credentials.UserName + ":" + credentials.Password;
            } else {
                return credentials.UserName + ":" + credentials.Password;
            }
        }
    }
    #endregion User / Pass
}
