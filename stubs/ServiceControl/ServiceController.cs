// Stand-in for System.ServiceProcess.ServiceController (a service of the Windows service control manager).
// Each service is a file <name>.json in the folder named by the RPA_SERVICES_DIR environment variable
// (default: <LocalApplicationData>/Services), e.g.
//   { "Status": "Running", "AcceptsStop": true, "StartCommand": null, "WorkingDirectory": null, "ProcessId": null }
// A service without a file is not installed. "AcceptsStop": false is a service that can't be stopped.
// Start runs StartCommand (through /bin/sh) when it is set and records its process; Stop ends that process.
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

            current.Status = ServiceControllerStatus.Running;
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
            return JsonSerializer.Deserialize<ServiceState>(File.ReadAllText(StatePath), Options);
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
        }
    }
}
