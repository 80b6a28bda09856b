/*
 * Keeps the saved remote targets of one solution in one shared dictionary, keyed by each target's
 * string form, and tracks which targets each project has handed to the shared connection pool. The
 * first assignment to SolutionDir creates the instance, reads the encrypted XML file targets.eosl
 * in that folder and raises OnInitialized. Save writes the whole dictionary back to the same file.
 * The dictionary members work only after that load, since the dictionary is created there.
 * AddTargetToTargetsPool and the two remove methods keep a per-project list in step with
 * TargetsPool registrations.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Xml.Serialization;
using GalveVio.VSBridgePackage.Common;

namespace GalveVio.VSBridgePackage.CommunicationCenter
{
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    internal class TargetSettingsCollection : IDictionary<string, TargetSettings> 
    {
        /// <summary>
        /// Instance event raised once, at the end of the first successful SolutionDir load;
        /// handlers must be attached through Instance before that assignment or they miss it.
        /// </summary>
        public event EventHandler OnInitialized;
        private static bool _isInitialized = false;

        #region Constructor

        /// <summary>
        /// Private, so Instance and the SolutionDir setter are the only creators; both dictionaries
        /// start null here.
        /// </summary>
        private TargetSettingsCollection()
        {
        }

        #endregion
        #region Members

        private static TargetSettingsCollection _instance;
        private string _filePath;
        private static string _solutionDir;
        private Dictionary<string, TargetSettings> _dctTargets;
        private Dictionary<GlueProjectNode, List<TargetSettings>> _dctActiveTargets;

        public static bool IsInitialized { get => _isInitialized; }

        #endregion
        #region Properties

        public static string SolutionDir
        {
            get => _solutionDir;
            // Only the first assignment that loads the file takes effect and later ones are
            // ignored, so switching solutions does not reload the file. An empty folder, or a
            // load that throws, leaves the store for the next assignment.
            set
            {
                if (!_isInitialized)
                {
                    // The value is stored before the empty check, so an empty assignment still
                    // replaces _solutionDir before it throws.
                    _solutionDir = value;
                    if (_instance == null)
                    {
                        _instance = new TargetSettingsCollection();
                    }
                    if (string.IsNullOrEmpty(SolutionDir))
                    {
                        throw new Exception("[ProjectDir] propt is not allowed to be empty.");
                    }
                    // For example, "C:\Sln" gives "C:\Sln\targets.eosl", while a value ending in a
                    // backslash gives a doubled separator.
                    _instance._filePath = SolutionDir + @"\targets.eosl";
                    _instance.LoadTargetsFromFile();
                    // The flag is set only after the load returns, so an exception from the load
                    // leaves it false.
                    _isInitialized = true;
                    if (_instance.OnInitialized != null)
                        _instance.OnInitialized(_instance, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Creates the instance lazily without loading anything; read before SolutionDir is set, it
        /// returns a collection whose _dctTargets is still null.
        /// </summary>
        public static TargetSettingsCollection Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new TargetSettingsCollection();
                }
                return _instance;
            }
        }

        #endregion
        #region IDictionary implementation
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return _dctTargets.GetEnumerator();
        }

        public IEnumerator<KeyValuePair<string, TargetSettings>> GetEnumerator()
        {
            return _dctTargets.GetEnumerator();
        }

        /// <summary>
        /// The key comes from iTarget.ToString(), so a second target with the same string form
        /// makes Dictionary.Add throw ArgumentException; Remove(TargetSettings) finds entries by
        /// that same string.
        /// </summary>
        public void Add(TargetSettings iTarget)
        {
            _dctTargets.Add(iTarget.ToString(), iTarget);
        }

        public void Remove(TargetSettings iTarget)
        {
            _dctTargets.Remove(iTarget.ToString());
        }

        public void Clear()
        {
            _dctTargets.Clear();
        }

        public void CopyTo(KeyValuePair<string, TargetSettings>[] array, int arrayIndex)
        {
            throw new NotImplementedException();
        }

        public int Count => _dctTargets.Keys.Count;

        public bool IsReadOnly => false;

        public bool ContainsKey(string key)
        {
            return _dctTargets.ContainsKey(key);
        }

        public bool Remove(string key)
        {
            return _dctTargets.Remove(key);
        }

        /// <summary>
        /// A null key or the key string of TargetSettings.Empty returns false without a dictionary
        /// lookup, and every miss hands back TargetSettings.Empty rather than null, so callers can
        /// use value without a null check.
        /// </summary>
        public bool TryGetValue(string key, out TargetSettings value)
        {
            if (key == null || key == TargetSettings.Empty.ToString())
            {
                value = TargetSettings.Empty;
                return false;
            }
            if (!_dctTargets.ContainsKey(key))
            {
                value = TargetSettings.Empty;
                return false;
            }
            return _dctTargets.TryGetValue(key, out value);
        }

        /// <summary>
        /// Unlike TryGetValue, the getter throws KeyNotFoundException for an unknown key, and the
        /// setter adds or replaces under any key, even one that differs from value.ToString().
        /// </summary>
        public TargetSettings this[string key]
        {
            get => _dctTargets[key];
            set => _dctTargets[key] = value;
        }

        public ICollection<string> Keys => _dctTargets.Keys;

        public ICollection<TargetSettings> Values => _dctTargets.Values;

        [Obsolete]
        public void Add(string key, TargetSettings value)
        {
            throw new NotImplementedException();
        }

        [Obsolete]
        public bool Remove(KeyValuePair<string, TargetSettings> item)
        {
            throw new NotImplementedException();
        }

        [Obsolete]
        public bool Contains(KeyValuePair<string, TargetSettings> item)
        {
            throw new NotImplementedException();
        }

        [Obsolete]
        public void Add(KeyValuePair<string, TargetSettings> item)
        {
            throw new NotImplementedException();
        }

        #endregion

        /// <summary>
        /// Records the target under its project, creating the map and the project's list on first
        /// use. It then registers host and user with TargetsPool, asking for
        /// CommunicationSettings.NumberOfConnectionsPerTarget connections. Adding the same target
        /// twice puts it in the list twice.
        /// </summary>
        public void AddTargetToTargetsPool(GlueProjectNode iPrjNode, TargetSettings iTarget)
        {
            if (_dctActiveTargets == null)
                _dctActiveTargets = new Dictionary<GlueProjectNode, List<TargetSettings>>();

            if (!_dctActiveTargets.ContainsKey(iPrjNode))
                _dctActiveTargets.Add(iPrjNode, new List<TargetSettings>());

            _dctActiveTargets[iPrjNode].Add(iTarget);
            GalveVio.CommunicationCenter.TargetsPool.GetInstance().AddTarget(iTarget.HostNameOrIP, iTarget.UserName, 
                iTarget.Password, CommunicationSettings.NumberOfConnectionsPerTarget);
        }

        /// <summary>
        /// AddTargetToTargetsPool must already have run for this project; otherwise the map is null
        /// or lacks the key, and the lookup throws. List.Remove takes out only the first matching
        /// entry.
        /// </summary>
        public void RemoveTargetFromTargetsPool(GlueProjectNode iPrjNode, TargetSettings iTarget, int iConnections)
        {
            _dctActiveTargets[iPrjNode].Remove(iTarget);
            GalveVio.CommunicationCenter.TargetsPool.GetInstance().RemoveTarget(iTarget.HostNameOrIP, iTarget.UserName);            
        }

        /// <summary>
        /// Unlike RemoveTargetFromTargetsPool, this ignores an unknown project or a map that is
        /// still null. The project's list is emptied but its key stays, so later adds reuse it.
        /// </summary>
        public void RemoveProjectTargets(GlueProjectNode iPrjNode)
        {
            if (_dctActiveTargets != null && _dctActiveTargets.ContainsKey(iPrjNode))
            {
                foreach(TargetSettings target in _dctActiveTargets[iPrjNode])
                {
                    GalveVio.CommunicationCenter.TargetsPool.GetInstance().RemoveTarget(target.HostNameOrIP, target.UserName);
                }
                _dctActiveTargets[iPrjNode].Clear();
            }
        }

        /// <summary>
        /// Serializes every stored target as one XML TargetSettings array and writes it encrypted
        /// over the file chosen by SolutionDir. It therefore depends on that first load having set
        /// _filePath and _dctTargets.
        /// </summary>
        public void Save()
        {
            var settings = new StringBuilder();
            StringWriter writer = new StringWriter(settings);
            XmlSerializer serializer = new XmlSerializer(typeof(TargetSettings[]));
            // The array is sized from Count, so CopyTo fills it exactly, in the dictionary's
            // enumeration order.
            TargetSettings[] targets = new TargetSettings[Count];
            _dctTargets.Values.CopyTo(targets, 0);
            serializer.Serialize(writer, targets);
            string data = settings.ToString();
            
            EncDec.EncryptTextToFile(_filePath,data, "ENCRYPTION_KEY_PLACEHOLDER");
        }

        #region Private functions

        /// <summary>
        /// Always starts from an empty dictionary. A missing or zero-length file leaves it empty;
        /// otherwise the decrypted XML array is added entry by entry under each target's ToString
        /// key.
        /// </summary>
        private void LoadTargetsFromFile()
        {
            _dctTargets = new Dictionary<string, TargetSettings>();
            if (File.Exists(_filePath))
            {
                _dctTargets = new Dictionary<string, TargetSettings>();
                StreamReader sr = new StreamReader(_filePath);
                if (sr.EndOfStream)
                {
                    sr.Close();
                    return;
                }

                try
                {
                    // The probe reader is closed before DecryptTextFromFile, which opens the file
                    // again by its path.
                    sr.Close();
                    string data = EncDec.DecryptTextFromFile(_filePath, "ENCRYPTION_KEY_PLACEHOLDER");

                    XmlSerializer deserializer = new XmlSerializer(typeof(TargetSettings[]));
                    TextReader reader = new StringReader(data);
                    TargetSettings[] targets = deserializer.Deserialize(reader) as TargetSettings[];
                    foreach (TargetSettings target in targets)
                        _dctTargets.Add(target.ToString(), target);
                }
                catch (Exception e)
                {
                    // Any decryption or XML error, including two stored targets with the same key,
                    // leaves the collection empty rather than partly loaded. The unreadable file is
                    // kept beside it, since the next Save writes over it.
                    NLog.LogManager.GetCurrentClassLogger().ErrorException("Loading " + _filePath + " failed; kept as " + _filePath + ".bak", e);
                    _dctTargets = new Dictionary<string, TargetSettings>();
                    File.Copy(_filePath, _filePath + ".bak", true);
                }
            }
        }

        #endregion
    }
}
