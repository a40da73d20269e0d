// Stand-in for System.ServiceProcess.ServiceController (a service of the Windows service control manager).
// Each service is a file <name>.json in the folder named by the RPA_SERVICES_DIR environment variable
// (default: <LocalApplicationData>/Services), e.g.
//   { "Status": "Running", "AcceptsStop": true, "StartCommand": null, "WorkingDirectory": null, "ProcessId": null,
//     "ReadyWhenListening": false }
// A service without a file is not installed. "AcceptsStop": false is a service that can't be stopped.
// Start runs StartCommand (through /bin/sh) when it is set and records its process; Stop ends that process.
// With "ReadyWhenListening": true a started service is StartPending until its process listens on a TCP
// port (as the service control manager waits for a service's OnStart, which returns once its web host
// has started), then Running; the caller's WaitForStatus timeout still holds.
using System.Diagnostics;
using System.Text.Json;

namespace System.ServiceProcess
{
    public class ServiceController
    {
        public const string ServicesFolderVariable = "RPA_SERVICES_DIR";

        private ServiceState state;

        public ServiceController(string name)
        {
            ServiceName = name;
        }

        public string ServiceName { get; }

        public ServiceControllerStatus Status => (state ??= Read()).Status;

        public bool CanStop
        {
            get
            {
                state ??= Read();
                return state.Status == ServiceControllerStatus.Running && state.AcceptsStop;
            }
        }

        public void Refresh()
        {
            state = null;
        }

        public void Start(string[] args)
        {
            var current = Read();
            if (current.Status != ServiceControllerStatus.Stopped)
            {
                throw new InvalidOperationException($"Cannot start service {ServiceName}: an instance of the service is already running.");
            }

            if (!string.IsNullOrWhiteSpace(current.StartCommand))
            {
                var startInfo = new ProcessStartInfo("/bin/sh") { UseShellExecute = false };
                startInfo.ArgumentList.Add("-c");
                startInfo.ArgumentList.Add("exec " + current.StartCommand + " \"$@\"");
                startInfo.ArgumentList.Add(ServiceName);
                foreach (var arg in args ?? Array.Empty<string>())
                {
                    startInfo.ArgumentList.Add(arg);
                }
                if (!string.IsNullOrWhiteSpace(current.WorkingDirectory))
                {
                    startInfo.WorkingDirectory = current.WorkingDirectory;
                }
                using var process = Process.Start(startInfo);
                current.ProcessId = process.Id;
            }

            current.Status = current.ReadyWhenListening && current.ProcessId != null ? ServiceControllerStatus.StartPending : ServiceControllerStatus.Running;
            Write(current);
            state = null;
        }

        public void Stop()
        {
            var current = Read();
            if (current.Status != ServiceControllerStatus.Running || !current.AcceptsStop)
            {
                throw new InvalidOperationException($"Cannot stop {ServiceName} service on computer '.'.");
            }

            if (current.ProcessId is int pid)
            {
                try
                {
                    using var process = Process.GetProcessById(pid);
                    process.Kill();
                    process.WaitForExit();
                }
                catch (ArgumentException)
                {
                    // The process has already ended.
                }
                current.ProcessId = null;
            }

            current.Status = ServiceControllerStatus.Stopped;
            Write(current);
            state = null;
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            var deadline = DateTime.UtcNow + timeout;
            while (Read().Status != desiredStatus)
            {
                if (DateTime.UtcNow >= deadline)
                {
                    throw new TimeoutException("Time out has expired and the operation has not been completed.");
                }
                Thread.Sleep(250);
            }
            state = null;
        }

        private string StatePath
        {
            get
            {
                var folder = Environment.GetEnvironmentVariable(ServicesFolderVariable);
                if (string.IsNullOrWhiteSpace(folder))
                {
                    folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Services");
                }
                return Path.Combine(folder, ServiceName + ".json");
            }
        }

        private ServiceState Read()
        {
            if (string.IsNullOrWhiteSpace(ServiceName) || !File.Exists(StatePath))
            {
                throw new InvalidOperationException($"Service {ServiceName} was not found on computer '.'.");
            }
            var value = JsonSerializer.Deserialize<ServiceState>(File.ReadAllText(StatePath), Options);
            if (value.Status == ServiceControllerStatus.StartPending && value.ProcessId is int pid && Listens(pid))
            {
                value.Status = ServiceControllerStatus.Running;
                Write(value);
            }
            return value;
        }

        /// <summary>True when one of the process's sockets (/proc/pid/fd links "socket:[inode]") is in LISTEN state (0A) in /proc/net/tcp or tcp6.</summary>
        private static bool Listens(int pid)
        {
            try
            {
                var sockets = Directory.GetFiles($"/proc/{pid}/fd").Select(fd => new FileInfo(fd).LinkTarget)
                    .Where(target => target != null && target.StartsWith("socket:[")).Select(target => target[8..^1]).ToHashSet();
                return new[] { "/proc/net/tcp", "/proc/net/tcp6" }.Where(File.Exists).SelectMany(table => File.ReadLines(table).Skip(1))
                    .Select(line => line.Split(' ', StringSplitOptions.RemoveEmptyEntries)).Any(fields => fields[3] == "0A" && sockets.Contains(fields[9]));
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                return false;
            }
        }

        private void Write(ServiceState value)
        {
            File.WriteAllText(StatePath, JsonSerializer.Serialize(value, Options));
        }

        private static readonly JsonSerializerOptions Options = new JsonSerializerOptions
        {
            WriteIndented = true,
            PropertyNameCaseInsensitive = true,
            Converters = { new System.Text.Json.Serialization.JsonStringEnumConverter() }
        };

        private class ServiceState
        {
            public ServiceControllerStatus Status { get; set; } = ServiceControllerStatus.Stopped;
            public bool AcceptsStop { get; set; } = true;
            public string StartCommand { get; set; }
            public string WorkingDirectory { get; set; }
            public int? ProcessId { get; set; }
            public bool ReadyWhenListening { get; set; }
        }
    }
}
