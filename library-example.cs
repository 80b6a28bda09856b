// An example of the communication center (GalveVioCommunicationCenter) used as a library, run by Mono's csharp as
// the README shows: a shell from TargetsPool runs one command, then SshSyncFS puts a file into a
// new remote folder, gets it back under another name, and removes both.
using System.IO;
using System.Threading;
using GalveVio.CommunicationCenter;
using GalveVio.CommunicationCenter.SyncFs;

string host = Environment.GetEnvironmentVariable("VSB_HOST") ?? "127.0.0.1";
string user = Environment.GetEnvironmentVariable("VSB_USER") ?? "vsbtest";
string password = Environment.GetEnvironmentVariable("VSB_PASSWORD") ?? "vsbtest-Pass1";

TargetsPool pool = TargetsPool.GetInstance();
pool.AddTarget(host, user, password, 1);
while (pool.GetAvalability(host, user) < 1) Thread.Sleep(100);
IDorratecShell shell = pool.ObtainTarget(host, user);
string answer;
if (BribeVio.BashShellUtill.SendCommand(shell, "echo $USER on $(uname -n)", out answer))
    Console.WriteLine("command answered: " + answer.Trim());

string local = Path.Combine(Path.GetTempPath(), "sync-example.txt");
string back = local + ".back";
File.WriteAllText(local, "written at " + DateTime.Now + "\n");
File.Delete(back);
string folder = "/home/" + user + "/sync-example-" + Guid.NewGuid().ToString("N").Substring(0, 8);
var sync = new SshSyncFS(null, host, user, password);
sync.Enqueue(local, folder + "/hello.txt", SshSyncFS.OperationType.Put);
sync.Enqueue(folder + "/hello.txt", back, SshSyncFS.OperationType.Get);
while (!File.Exists(back) || new FileInfo(back).Length == 0) Thread.Sleep(100);
Console.WriteLine("fetched back: " + File.ReadAllText(back).Trim());

sync.Enqueue(null, folder + "/hello.txt", SshSyncFS.OperationType.Rm);
sync.Enqueue(null, folder, SshSyncFS.OperationType.Rmdir);
while (BribeVio.BashShellUtill.SendCommand(shell, "test -d " + folder, out answer)) Thread.Sleep(100);
Console.WriteLine("remote folder gone: " + folder);
sync.Stop();
