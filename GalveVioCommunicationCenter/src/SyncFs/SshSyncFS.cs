/*
 * Replays file changes to a remote host on a worker thread, through one sftp connection taken from
 * TargetsPool. Callers Enqueue get, put, rmdir or rm requests. The worker started by the
 * constructor waits on a reset event, serves the queue in order, and after Stop hands the
 * connection back to the pool. The queue is shared between callers and the worker, and each
 * enqueue and dequeue is locked. Results of the sftp calls are ignored, so a failed transfer is
 * neither retried nor reported.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.IO;

namespace GalveVio.CommunicationCenter.SyncFs
{
    public class SshSyncFS
    {
        public enum OperationType { Get, Put, Rmdir, Rm };

        private IDorratecFtp _DorratecFtp;
        private uint _ListenerCookie;
        private uint _RunningDocTableCookie;
        private IServiceProvider _ServiceProvider;
        private Thread _SyncFilesThread;
        private string _Host;
        private string _User;
        /// <summary>
        /// Cleared by Stop and checked before each wait and each dequeue, so the worker ends after
        /// the request in progress.
        /// </summary>
        private bool _Run = true;
        private Queue<SyncRequest> _SyncRequests = new Queue<SyncRequest>();
        /// <summary>
        /// Starts unsignalled, so the worker sleeps until the first Enqueue or Stop.
        /// </summary>
        private ManualResetEvent _RequestWaiting = new ManualResetEvent(false);

        /// <summary>
        /// One queued request; Rmdir and Rm act on Dest only and ignore Source.
        /// </summary>
        private class SyncRequest
        {
            internal string Source { get; private set; }
            internal string Dest { get; private set; }
            internal OperationType Operation { get; private set; }
            internal SyncRequest(string src, string dest, OperationType oper)
            {
                this.Source = src;
                this.Dest = dest;
                this.Operation = oper;
            }
        }
        
        public SshSyncFS(IServiceProvider provider,
            string host, string user, string password)
        {
            // init members
            _Host = host;
            _User = user;
            _ServiceProvider = provider;

            // init connection
            _DorratecFtp = TargetsPool.GetInstance().ObtainSftpTarget(host, user, password);

            // Create thread
            _SyncFilesThread = new Thread(SyncThread);
            // Started last, so the worker sees the sftp connection already assigned.
            _SyncFilesThread.Start();
        }

        /// <summary>
        /// Clears the flag and wakes the worker, which ends and hands the sftp connection back to
        /// the pool; requests still queued are dropped.
        /// </summary>
        public void Stop()
        {
            _Run = false;
            _RequestWaiting.Set();
        }

        public void Enqueue(string src, string dest, OperationType type)
        {
            SyncRequest req = new SyncRequest(src, dest, type);
            lock (_SyncRequests)
            {
                _SyncRequests.Enqueue(req);
                _RequestWaiting.Set(); 
            }
        }

        public string GetUser()
        {
            return _User;
        }

        public string GetHost()
        {
            return _Host;
        }

        internal void SyncThread()
        {
            SyncRequest req = null;
            while (_Run)
            {
                _RequestWaiting.WaitOne();
                // Consumed on waking, so a request queued while the others are served wakes the
                // loop again.
                _RequestWaiting.Reset();
                while (_Run && _SyncRequests.Count > 0)
                {
                    lock (_SyncRequests)
                    {
                        // Only the dequeue is locked; the transfer runs outside the lock, so
                        // Enqueue is not blocked during it.
                        req = _SyncRequests.Dequeue(); 
                    }
                    if (req != null) 
                    {
                        switch (req.Operation)
                        {
                            case OperationType.Get:
                                _DorratecFtp.Get(req.Source, req.Dest);
                                break;
                            case OperationType.Put:
                                string dirPath = Path.GetDirectoryName(req.Dest);
                                dirPath = dirPath.Replace("\\", "/");
                                _DorratecFtp.Mkdir(dirPath);
                                _DorratecFtp.Put(req.Source, req.Dest);
                                break;
                            case OperationType.Rmdir:
                                _DorratecFtp.Rmdir(req.Dest);
                                break;
                            case OperationType.Rm:
                                _DorratecFtp.Rm(req.Dest);
                                break;
                        }
                    }
                }
            }
            // Runs once Stop ends the loop; the pool keeps the connection if it is still connected
            // and closes it otherwise.
            TargetsPool.GetInstance().ReleaseSftpTarget(_DorratecFtp);
        }
    }
}
