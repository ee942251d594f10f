// STAND-IN for the Windows service manager, which Mono lacks (see README "## Start"). It does the service
// manager's part and no more: it creates the service, calls its OnStart(args) as the service manager does (the
// method is Protected: through reflection) and, when the process is asked to end (Ctrl+C / SIGTERM), its OnStop.
// Run it with mono from its build folder, which holds auditService.exe, NLog.config and SystemConfig.xml:
// Application.StartupPath, where OnStart looks for SystemConfig.xml and the licence, is that folder.
using System;
using System.Reflection;
using Mono.Unix;
using Mono.Unix.Native;

static class ServiceHost
{
    static void Main(string[] args)
    {
        var service = new auditService.auditService();
        Call(service, "OnStart", new object[] { args });
        Console.WriteLine("OnStart returned; Ctrl+C or SIGTERM stops the service.");
        UnixSignal.WaitAny(new[] { new UnixSignal(Signum.SIGINT), new UnixSignal(Signum.SIGTERM) });
        Call(service, "OnStop", new object[0]);
    }

    static void Call(object service, string method, object[] args) =>
        service.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, args);
}
