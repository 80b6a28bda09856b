using System;
using System.Collections.Generic;
using System.Threading;
using System.Linq;

namespace GalveVio.CommunicationCenter
{
    /// <summary>
    /// Pool of pre-opened shells and sftp connections to targets
    /// </summary>
    public class TargetsPool
    {
        /// <summary>
        /// Shells that connected and are ready to hand out, keyed by "user@host" (the shell's group
        /// key); guarded by lock(this).
        /// </summary>
        private Dictionary<string, List<IDorratecShell> > _ActiveShellPool = new Dictionary<string, List<IDorratecShell> >();
        /// <summary>
        /// Shells handed out by ObtainTarget; they stay here until RemoveUsedTarget discards them
        /// all.
        /// </summary>
        private List<IDorratecShell> _InuseShells = new List<IDorratecShell>();
        private Thread _OpenShellsThread = null;
        private bool _Run = true;
        /// <summary>
        /// Shells created but not yet connected; the background thread drains this queue. Guarded
        /// by _QueueLock.
        /// </summary>
        private Queue<IDorratecShell> _Wait4ConnectQueue = new Queue<IDorratecShell>();
        private object _QueueLock = new object();
        /// <summary>
        /// Starts signalled, so the background thread makes one pass over the queue as soon as it
        /// starts.
        /// </summary>
        private ManualResetEvent _NewConnectionsEvent = new ManualResetEvent(true);
        private Dictionary<string, List<DORRATECSshFtp> > _ActiveDorratecFtp =
            new Dictionary<string, List<DORRATECSshFtp> >();
        /// <summary>
        /// Lazily created singleton; GetInstance builds it under _InstanceLock, so two first calls
        /// on different threads share one pool and one thread.
        /// </summary>
        private static TargetsPool _This; 
        private static readonly object _InstanceLock = new object();

        private TargetsPool()
        {
            // The connect thread starts in the constructor. It is a background thread, so it does
            // not keep the process alive when the application shuts down.
            _OpenShellsThread = new Thread(OpenShells);
            _OpenShellsThread.Name = "OpenShellsThread";
            _OpenShellsThread.IsBackground = true;
            _OpenShellsThread.Start();
        }

        public static TargetsPool GetInstance()
        {
            lock (_InstanceLock)
            {
                if (_This == null)
                {
                    _This = new TargetsPool();
                }
            }
            return _This;
        }

        /// <summary>
        /// Add target to targets pool
        /// </summary>
        /// <param name="host">Host name</param>
        /// <param name="user">User name</param>
        /// <param name="password">Host password</param>
        /// <param name="numInstances">Number of pre-opened shells to host</param>
        public void AddTarget(string host, string user, string password, int numInstances)
        {
            // LOCALHOST/CYGWIN with an empty password selects a local Cygwin shell instead of SSH;
            // any other combination goes to SSH.
            if (host == "LOCALHOST" &&
                user == "CYGWIN" &&
                password == string.Empty)
            {
                AddCygwinTarget(numInstances);
                return;
            }

            AddSshTarget(host, user, password, numInstances);
        }

        private void AddSshTarget(string host, string user, string password, int numInstances)
        {
            for(int i=0; i<numInstances; i++)
            {
                lock (_QueueLock)
                {
                    _Wait4ConnectQueue.Enqueue(new DORRATECSshShell(host, user, password));
                }
            }
            // Set only after every instance is queued, so the connect thread wakes once for the
            // whole batch.
            _NewConnectionsEvent.Set();
        }

        private void AddCygwinTarget(int numInstances)
        {
            for (int i = 0; i < numInstances; i++)
            {
                lock (_QueueLock)
                {
                    _Wait4ConnectQueue.Enqueue(new DORRATECCygwinShell());
                }
            }
            _NewConnectionsEvent.Set();
        }

        /// <summary>
        /// Remove target from target pool
        /// </summary>
        /// <param name="shell">shell to remove</param>
        public void RemoveTarget(IDorratecShell shell)
        {
            // The pool dictionary is guarded by lock(this), the same lock ObtainTarget and
            // OpenShells use.
            lock (this)
            {
                if (_ActiveShellPool.ContainsKey(shell.GetGroupKey()))
                {
                    // The whole group for its key is removed, so the passed shell and the other
                    // pooled shells in that group are all discarded.
                    shell.Discard();
                    foreach (IDorratecShell pooled in _ActiveShellPool[shell.GetGroupKey()])
                    {
                        pooled.Discard();
                    }
                    _ActiveShellPool.Remove(shell.GetGroupKey());
                }
            }
        }

        /// <summary>
        /// Remove target from pool
        /// </summary>
        /// <param name="host">Target host name</param>
        /// <param name="userName">Target user name</param>
        public void RemoveTarget(string host, string userName)
        {
            // Must match GetGroupKey's "user@host" form, or the lookup misses.
            string id = userName + "@" + host;
            lock (this)
            {
                if (_ActiveShellPool.ContainsKey(id))
                {
                    List<IDorratecShell> shells = _ActiveShellPool[id];
                    foreach (IDorratecShell shell in shells)
                    {
                        shell.Discard();
                    }
                    _ActiveShellPool.Remove(id);
                }
            }
        }

        /// <summary>
        /// Obtain shell from identified target
        /// </summary>
        /// <param name="host">Target host name</param>
        /// <param name="user">Traget user</param>
        public IDorratecShell ObtainTarget(string host, string user)
        {
            IDorratecShell shell = null;
            string id = user + "@" + host;
            lock (this)
            {
                if (_ActiveShellPool.ContainsKey(id))
                {
                    if (_ActiveShellPool[id].Count > 0)
                    {
                        // Takes the oldest pooled shell (FIFO) and queues one replacement for the
                        // same target, so the pool refills to its size.
                        shell = _ActiveShellPool[id].First();
                        _InuseShells.Add(shell);

                        _ActiveShellPool[id].RemoveAt(0);

                        // The refill goes through AddTarget, so a Cygwin shell is refilled as
                        // Cygwin only if its GetHost/GetUser/GetPassword report LOCALHOST, CYGWIN
                        // and an empty string.
                        AddTarget(shell.GetHost(),
                            shell.GetUser(),
                            shell.GetPassword(),
                            1);
                    }
                }
            }
            // Null when the target has no connected shell yet; callers must check.
            return shell;
        }

        /// <summary>
        /// Remove used targets
        /// </summary>
        public void RemoveUsedTarget()
        {
            lock (this)
            {
                foreach (IDorratecShell shell in _InuseShells)
                {
                    shell.Discard();
                }

                _InuseShells.Clear();
            }
        }

        /// <summary>
        /// timeout is not used. The test shell is closed once the connection has been tried.
        /// </summary>
        public bool TestSshTarget(string host, string usr, string password, int timeout)
        {
            bool res = false;
            IDorratecShell dorratecShell = new DORRATECSshShell(host, usr, password);

            if (dorratecShell.Connect())
            {
                res = true;
            }
            dorratecShell.Close();
            return res;
        }

        /// <summary>
        /// Returns available shells for host and user
        /// </summary>
        /// <param name="host">Target host name</param>
        /// <param name="user">Target user</param>
        public int GetAvalability(string host, string user)
        {
            int availableShells = 0;
            string id = user + "@" + host;
            lock (this)
            {
                if (_ActiveShellPool.ContainsKey(id))
                {
                    availableShells = _ActiveShellPool[id].Count;
                }
            }
            return availableShells;
        }

        /// <summary>
        /// Returns pending shells for targets
        /// </summary>
        /// <param name="host">Target host name</param>
        /// <param name="user">Target user</param>
        public int GetPendingShells(string host, string user)
        {
            int numberOfPendingShells = 0;
            String shellHost;
            String shellUser;

            lock (_QueueLock)
            {
                // Counts queued shells that are not yet connected; a shell the connect thread has
                // already dequeued but not finished connecting is counted in neither this nor
                // GetAvalability.
                foreach (IDorratecShell shell in _Wait4ConnectQueue)
                {
                    shellHost = shell.GetHost();
                    shellUser = shell.GetUser();
                    if (shellUser != null && shellHost != null &&
                        shellUser == user &&
                        shellHost == host)
                    {
                        ++numberOfPendingShells;
                    }
                }
            }
            return numberOfPendingShells;
        }

        /// <summary>
        /// Reads the pool under lock(this), like the other readers. Returns true when at least
        /// one target key exists, even if its shell list is empty.
        /// </summary>
        public bool GetActiveTargets(out List<string> targetList)
        {
            bool returnStatus = false;
            targetList = new List<string>();
            lock (this)
            {
                foreach (KeyValuePair<string, List<IDorratecShell>> kvp in _ActiveShellPool)
                {
                    targetList.Add(kvp.Key);
                }
            }
            if (targetList.Count > 0)
            {
                returnStatus = true;
            }
            return returnStatus;
        }

        /// <summary>
        /// Reuses an idle sftp connection for user@host if one exists; otherwise opens a new one,
        /// and the result of Connect is not checked. The sftp dictionary is guarded by locking it,
        /// as connections also come back from SshSyncFS's worker thread.
        /// </summary>
        public IDorratecFtp ObtainSftpTarget(string host, string user, string password)
        {
            DORRATECSshFtp dorratecSftp = null;
            string id = user + "@" + host;
            lock (_ActiveDorratecFtp)
            {
                if (_ActiveDorratecFtp.ContainsKey(id) &&
                    _ActiveDorratecFtp[id].Count > 0)
                {
                    dorratecSftp = _ActiveDorratecFtp[id].First();
                    _ActiveDorratecFtp[id].Remove(dorratecSftp);
                }
                else
                {
                    dorratecSftp = new DORRATECSshFtp(host, user, password);
                    dorratecSftp.Connect();
                }
            }
            return dorratecSftp;
        }

        /// <summary>
        /// Only connected connections go back to the pool; a disconnected one is closed. The cast
        /// means the argument must be a DORRATECSshFtp.
        /// </summary>
        public void ReleaseSftpTarget(IDorratecFtp dorratecFtp)
        {
            if (dorratecFtp.IsConnected())
            {
                DORRATECSshFtp sftp = (DORRATECSshFtp)dorratecFtp;

                string id = sftp.User + "@" + sftp.Host;
                lock (_ActiveDorratecFtp)
                {
                    if (!_ActiveDorratecFtp.ContainsKey(id))
                    {
                        _ActiveDorratecFtp[id] = new List<DORRATECSshFtp>();

                    }
                    _ActiveDorratecFtp[id].Add(sftp);
                }
            }
            else
            {
                dorratecFtp.Close();
            }
        }

        internal void OpenShells()
        {
            while (_Run)
            {
                try
                {
                    _NewConnectionsEvent.WaitOne();
                    // Consumed on waking, so targets added while the queue is served wake the
                    // loop again.
                    _NewConnectionsEvent.Reset();
                    // Count is read outside _QueueLock; the Dequeue under the lock is safe only
                    // because this thread is the only consumer.
                    while (_Wait4ConnectQueue.Count > 0)
                    {
                        IDorratecShell nextShell;
                        lock (_QueueLock)
                        {
                            nextShell = _Wait4ConnectQueue.Dequeue();
                        }
                        // Connect blocks; it is called outside every lock so that ObtainTarget and
                        // AddTarget are not held up while a connection is made.
                        if (nextShell.Connect())
                        {
                            string id = nextShell.GetGroupKey();
                            lock (this)
                            {
                                if (!_ActiveShellPool.ContainsKey(id))
                                {
                                    _ActiveShellPool.Add(id, new List<IDorratecShell>());
                                }

                                _ActiveShellPool[id].Add(nextShell);
                            }
                        }
                        else
                        {
                            nextShell.Close();
                            nextShell.Discard();
                        }
                    }
                }
                catch (Exception)
                {
                    // A shell whose Connect or Discard threw is dropped; the rest of the queue is
                    // served on the next pass.
                    _NewConnectionsEvent.Set();
                }
            }
        }
    }
}
