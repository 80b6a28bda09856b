using System;
using System.Diagnostics;
using System.Runtime.Serialization;
using GalveVio.VSBridgePackage.NlogUtils;

namespace GalveVio.VSBridgePackage.CommunicationCenter
{
    /// <summary>
    /// Login settings for one remote target. Setters raise IsDirty; only the deserializing
    /// constructor and ResetDirtyFlag clear it.
    /// </summary>
    [Serializable]
    public class TargetSettings : ISerializable
    {
        /// <summary>
        /// Shared sentinel. ToString compares by reference, so only this instance prints "(none)".
        /// Another default-constructed instance prints "@".
        /// </summary>
        public static readonly TargetSettings Empty = new TargetSettings();

        // serialization constants
        private const string HOSTNAME_OR_IP = "hostNameOrIp";
        private const string USERNAME = "username";
        private const string PASSWORD = "password";
        private const string TIMEOUT = "timeout";

        private string _hostNameOrIp;
        private string _userName;
        private string _password;
        private int _timeOut;
        private bool _isDirty;

        /// <summary>
        /// Deserializes the settings.
        /// </summary>
        /// <param name="info">The info.</param>
        /// <param name="ctxt">The CTXT.</param>
        public TargetSettings(SerializationInfo info, StreamingContext ctxt)
        {
            // Keys and types must match GetObjectData; GetValue throws SerializationException for
            // a missing key. Renaming a key constant stops previously stored settings from
            // loading.
            _hostNameOrIp = (string)info.GetValue(HOSTNAME_OR_IP, typeof(string));
            _userName = (string)info.GetValue(USERNAME, typeof(string));
            _password = (string)info.GetValue(PASSWORD, typeof(string));
            _timeOut = (int)info.GetValue(TIMEOUT, typeof(int));
            _isDirty = false;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TargetSettings"/> class.
        /// </summary>
        public TargetSettings()
        {
            // Fields start as empty strings rather than null, and the timeout starts at 30.
            _password = _userName = _hostNameOrIp = string.Empty;
            _timeOut = 30;
        }

        /// <summary>
        /// C'TOR
        /// </summary>
        /// <param name="hostNameOrIp"></param>
        /// <param name="userName"></param>
        /// <param name="password"></param>
        public TargetSettings(string hostNameOrIp, string userName, string password,int iTimeOut)
        {
            // _isDirty stays false, so a newly built instance does not count as changed.
            _hostNameOrIp = hostNameOrIp;
            _userName = userName;
            _password = password;
            _timeOut = iTimeOut;
        }

        public TargetSettings(string usernameAtHost, string password, int iTimeOut)
        {
            // Expects exactly "user@host". For example, "builder@box1" gives user "builder" and
            // host "box1". The asserts require exactly one '@' with text on both sides, so "a@b@c"
            // yields three parts. A null argument throws at Split.
            var arr = usernameAtHost.Split('@');
            NlogUtils.Debug.Assert(arr != null);
            NlogUtils.Debug.Assert(arr.Length == 2);
            NlogUtils.Debug.Assert(!string.IsNullOrEmpty(arr[0]));
            NlogUtils.Debug.Assert(!string.IsNullOrEmpty(arr[1]));
            // The part after '@' is the host and the part before it is the user.
            _hostNameOrIp = arr[1];
            _userName = arr[0];
            _password = password;
            _timeOut = iTimeOut;
        }

        internal bool IsDirty
        {
            get { return _isDirty; }
        }

        /// <summary>
        /// Gets or sets the host name or IP.
        /// </summary>
        /// <value>The host name or IP.</value>
        public string HostNameOrIP
        {
            get
            {
                return _hostNameOrIp;
            }
            set
            {
                _hostNameOrIp = value;
                setDirty();
            }
        }

        /// <summary>
        /// Gets or sets the name of the user.
        /// </summary>
        /// <value>The name of the user.</value>
        public string UserName
        {
            get
            {
                return _userName;
            }
            set
            {
                _userName = value;
                setDirty();
            }
        }

        /// <summary>
        /// Gets or sets the password.
        /// </summary>
        /// <value>The password.</value>
        public string Password
        {
            get
            {
                return _password;
            }
            set
            {
                _password = value;
                setDirty();
            }
        }

        /// <summary>
        /// Gets or sets the time out.
        /// </summary>
        /// <value>The time out.</value>
        public int TimeOut
        {
            get
            {
                return _timeOut;
            }
            set
            {
                _timeOut = value;
                setDirty();
            }
        }

        /// <summary>
        /// Gets the object data.
        /// </summary>
        /// <param name="info">The info.</param>
        /// <param name="ctxt">The CTXT.</param>
        public void GetObjectData(SerializationInfo info, StreamingContext ctxt)
        {
            info.AddValue(HOSTNAME_OR_IP, _hostNameOrIp);
            info.AddValue(USERNAME, _userName);
            info.AddValue(PASSWORD, _password);
            info.AddValue(TIMEOUT, _timeOut);
        }

        /// <summary>
        /// Resets the dirty flag.
        /// </summary>
        internal void ResetDirtyFlag()
        {
            _isDirty = false;
        }

        /// <summary>
        /// Sets the dirty flag.
        /// </summary>
        private void setDirty()
        {
            _isDirty = true;
        }

        /// <summary>
        /// To the string.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // This is a reference comparison, because no equality operator is defined here.
            if (this == Empty)
                return "(none)";

            return String.Format("{0}@{1}", UserName, HostNameOrIP);
        }
    }
}
