// Stand-in for the Windows registry (HKEY_LOCAL_MACHINE) behind IRegistryWrapper, for machines without it.
// Keys and values are kept in registry.json in the folder named by the RPA_REGISTRY_DIR environment
// variable (default: <LocalApplicationData>/Registry). Key paths are matched without regard to case,
// as in the registry. 006's WrapperModule registers it where the registry is not to be had; the file is
// compiled into 006 (FoxCentral.Infrastructure.Common.csproj), as it implements 006's interface.
using System.Text.Json;
using System.Text.Json.Nodes;

namespace FoxCentral.Infrastructure.Common.Wrappers;

public class FileRegistryWrapper : IRegistryWrapper
{
    public const string RegistryFolderVariable = "RPA_REGISTRY_DIR";

    private static readonly object StoreLock = new object();

    public bool DeleteKeyValue(string keyPath)
    {
        if (string.IsNullOrWhiteSpace(keyPath))
            throw new ArgumentException("keyPath cannot be empty.", nameof(keyPath));

        lock (StoreLock)
        {
            var store = ReadStore();
            var key = FindKey(store, keyPath);
            // As the registry: a missing key or one with subkeys is not deleted.
            if (key == null || store.Any(k => IsBelow(k.Key, key)))
            {
                return false;
            }
            store.Remove(key);
            WriteStore(store);
            return true;
        }
    }

    public bool DeleteKeyValue(string keyPath, string valueName)
    {
        CheckNames(keyPath, valueName);
        lock (StoreLock)
        {
            var store = ReadStore();
            var key = FindKey(store, keyPath);
            if (key == null)
            {
                return false;
            }
            var values = store[key]!.AsObject();
            var name = FindValueName(values, valueName);
            if (name == null)
            {
                return false;
            }
            values.Remove(name);
            WriteStore(store);
            return true;
        }
    }

    public bool DeleteKeyTree(string keyPath)
    {
        if (string.IsNullOrWhiteSpace(keyPath))
            throw new ArgumentException("keyPath cannot be empty.", nameof(keyPath));

        lock (StoreLock)
        {
            var store = ReadStore();
            var key = FindKey(store, keyPath);
            if (key == null)
            {
                return false;
            }
            foreach (var name in store.Select(k => k.Key).Where(k => k == key || IsBelow(k, key)).ToList())
            {
                store.Remove(name);
            }
            WriteStore(store);
            return true;
        }
    }

    public string? GetStringKeyValue(string keyPath, string valueName)
    {
        return GetValue(keyPath, valueName)?.ToString();
    }

    public void SetStringValue(string keyPath, string valueName, string value)
    {
        if (value == null) throw new ArgumentNullException(nameof(value));
        SetValue(keyPath, valueName, JsonValue.Create(value));
    }

    public bool GetBoolKeyValue(string keyPath, string valueName)
    {
        return Convert.ToBoolean(GetIntKeyValue(keyPath, valueName));
    }

    public void SetBoolValueToIntKey(string keyPath, string valueName, bool valueToSet)
    {
        SetValue(keyPath, valueName, JsonValue.Create(valueToSet ? 1 : 0));
    }

    public int GetIntKeyValue(string keyPath, string valueName)
    {
        var value = GetValue(keyPath, valueName);
        if (value == null)
        {
            return 0;
        }
        // As the registry's (int) cast: a value stored as a string is no int.
        if (value.GetValueKind() != JsonValueKind.Number)
        {
            throw new InvalidCastException($"The value {valueName} is not a DWORD.");
        }
        return value.GetValue<int>();
    }

    public void SetIntValueToIntKey(string keyPath, string valueName, int valueToSet)
    {
        SetValue(keyPath, valueName, JsonValue.Create(valueToSet));
    }

    private static JsonNode? GetValue(string keyPath, string valueName)
    {
        CheckNames(keyPath, valueName);
        lock (StoreLock)
        {
            var store = ReadStore();
            var key = FindKey(store, keyPath);
            if (key == null)
            {
                // The wrapper opens keys with CreateSubKey, so reading a missing key creates it.
                store[Normalize(keyPath)] = new JsonObject();
                WriteStore(store);
                return null;
            }
            var values = store[key]!.AsObject();
            var name = FindValueName(values, valueName);
            return name == null ? null : values[name];
        }
    }

    private static void SetValue(string keyPath, string valueName, JsonNode value)
    {
        CheckNames(keyPath, valueName);
        lock (StoreLock)
        {
            var store = ReadStore();
            var key = FindKey(store, keyPath) ?? Normalize(keyPath);
            var values = store[key]?.AsObject() ?? new JsonObject();
            var name = FindValueName(values, valueName) ?? valueName;
            values[name] = value;
            store[key] = values;
            WriteStore(store);
        }
    }

    /// <summary>
    /// In the registry an empty value name means the key's default value. Here an empty or blank
    /// value name throws, and so does a blank key path.
    /// </summary>
    private static void CheckNames(string keyPath, string valueName)
    {
        if (string.IsNullOrWhiteSpace(keyPath)) throw new ArgumentNullException(nameof(keyPath));

        if (string.IsNullOrWhiteSpace(valueName)) throw new ArgumentNullException(nameof(valueName));
    }

    private static string Normalize(string keyPath)
    {
        // In the registry a key name may contain a forward slash. Here both slash kinds separate
        // keys and empty parts are dropped, so "A//B/" becomes "A\B".
        return string.Join("\\", keyPath.Split('\\', '/', StringSplitOptions.RemoveEmptyEntries));
    }

    /// <summary>
    /// Only keys stored as entries of their own are found. In the registry, A exists once A\B does.
    /// Here a parent that was never written gives null, so DeleteKeyTree on it returns false and
    /// leaves A\B in place.
    /// </summary>
    private static string? FindKey(JsonObject store, string keyPath)
    {
        var wanted = Normalize(keyPath);
        return store.Select(k => k.Key).FirstOrDefault(k => string.Equals(k, wanted, StringComparison.OrdinalIgnoreCase));
    }

    private static string? FindValueName(JsonObject values, string valueName)
    {
        return values.Select(v => v.Key).FirstOrDefault(v => string.Equals(v, valueName, StringComparison.OrdinalIgnoreCase));
    }

    private static bool IsBelow(string key, string parent)
    {
        return key.StartsWith(parent + "\\", StringComparison.OrdinalIgnoreCase);
    }

    private static string StorePath
    {
        get
        {
            var folder = Environment.GetEnvironmentVariable(RegistryFolderVariable);
            if (string.IsNullOrWhiteSpace(folder))
            {
                folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Registry");
            }
            return Path.Combine(folder, "registry.json");
        }
    }

    private static JsonObject ReadStore()
    {
        return File.Exists(StorePath) ? JsonNode.Parse(File.ReadAllText(StorePath))!.AsObject() : new JsonObject();
    }

    private static void WriteStore(JsonObject store)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(StorePath)!);
        File.WriteAllText(StorePath, store.ToJsonString(new JsonSerializerOptions { WriteIndented = true }));
    }
}
