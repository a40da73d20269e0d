/*
 * Reads, writes and deletes values under HKEY_LOCAL_MACHINE through the Microsoft.Win32 registry
 * API. A blank key path or value name throws before any registry access. The delete methods turn
 * every exception into false. The getters and setters create a missing key and let registry errors
 * propagate.
 */
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Versioning;
using Microsoft.Win32;

namespace FoxCentral.Infrastructure.Common.Wrappers;

[ExcludeFromCodeCoverage]
public class RegistryWrapper : IRegistryWrapper
{
    [SupportedOSPlatform("windows")]
    public bool DeleteKeyValue(string keyPath)
    {
        // Throws ArgumentException here, unlike the ArgumentNullException used by the two-argument
        // methods.
        if (string.IsNullOrWhiteSpace(keyPath))
            throw new ArgumentException("keyPath cannot be empty.", nameof(keyPath));

        try
        {
            // DeleteSubKey throws for a missing key or for a key that still has subkeys, and the
            // catch turns that into false. DeleteKeyTree removes subkeys as well.
            Registry.LocalMachine.DeleteSubKey(keyPath);

            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }
    
    [SupportedOSPlatform("windows")]
    public bool DeleteKeyValue(string keyPath, string valueName)
    {
        if (string.IsNullOrWhiteSpace(keyPath)) throw new ArgumentNullException(nameof(keyPath));

        if (string.IsNullOrWhiteSpace(valueName)) throw new ArgumentNullException(nameof(valueName));

        try
        {
            // A missing key or value, or any registry error, yields false.
            using var key = Registry.LocalMachine.OpenSubKey(keyPath, true);
            if (key == null)
            {
                return false;
            }
            key.DeleteValue(valueName);

            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }

    [SupportedOSPlatform("windows")]
    public bool DeleteKeyTree(string keyPath)
    {
        if (string.IsNullOrWhiteSpace(keyPath))
            throw new ArgumentException("keyPath cannot be empty.", nameof(keyPath));

        try
        {
            Registry.LocalMachine.DeleteSubKeyTree(keyPath);

            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }

    [SupportedOSPlatform("windows")]
    public string? GetStringKeyValue(string keyPath, string valueName)
    {
        if (string.IsNullOrWhiteSpace(keyPath)) throw new ArgumentNullException(nameof(keyPath));

        if (string.IsNullOrWhiteSpace(valueName)) throw new ArgumentNullException(nameof(valueName));

        // CreateSubKey opens the key writable and creates it when absent, so even a read leaves
        // the key behind. A missing value gives null.
        var key = Registry.LocalMachine.CreateSubKey(keyPath)!;
        var value = key.GetValue(valueName);
        return value?.ToString();
    }

    [SupportedOSPlatform("windows")]
    public void SetStringValue(string keyPath, string valueName, string value)
    {
        if (string.IsNullOrWhiteSpace(keyPath)) throw new ArgumentNullException(nameof(keyPath));

        if (string.IsNullOrWhiteSpace(valueName)) throw new ArgumentNullException(nameof(valueName));

        var key = Registry.LocalMachine.CreateSubKey(keyPath)!;
        // A string value is written as REG_SZ, and a null value makes SetValue throw.
        key.SetValue(valueName, value);
    }

    [SupportedOSPlatform("windows")]
    public bool GetBoolKeyValue(string keyPath, string valueName)
    {
        if (string.IsNullOrWhiteSpace(keyPath)) throw new ArgumentNullException(nameof(keyPath));

        if (string.IsNullOrWhiteSpace(valueName)) throw new ArgumentNullException(nameof(valueName));

        var key = Registry.LocalMachine.CreateSubKey(keyPath)!;
        // A missing value defaults to 0, which reads as false. Any non-zero DWORD, such as 2,
        // reads as true, and a non-integer value makes the cast throw.
        var value = (int)key.GetValue(valueName, 0);
        return Convert.ToBoolean(value);
    }

    [SupportedOSPlatform("windows")]
    public void SetBoolValueToIntKey(string keyPath, string valueName, bool valueToSet)
    {
        if (string.IsNullOrWhiteSpace(keyPath)) throw new ArgumentNullException(nameof(keyPath));

        if (string.IsNullOrWhiteSpace(valueName)) throw new ArgumentNullException(nameof(valueName));

        // Stored as a DWORD of 1 or 0, the form GetBoolKeyValue reads back.
        var value = valueToSet ? 1 : 0;
        
        var key = Registry.LocalMachine.CreateSubKey(keyPath)!;
        key.SetValue(valueName, value);
    }

    [SupportedOSPlatform("windows")]
    public int GetIntKeyValue(string keyPath, string valueName)
    {
        if (string.IsNullOrWhiteSpace(keyPath)) throw new ArgumentNullException(nameof(keyPath));

        if (string.IsNullOrWhiteSpace(valueName)) throw new ArgumentNullException(nameof(valueName));

        var key = Registry.LocalMachine.CreateSubKey(keyPath)!;
        // A missing value yields 0, so callers cannot tell it apart from a stored 0.
        var value = (int)key.GetValue(valueName, 0);

        return value;
    }
    
    [SupportedOSPlatform("windows")]
    public void SetIntValueToIntKey(string keyPath, string valueName, int valueToSet)
    {
        if (string.IsNullOrWhiteSpace(keyPath)) throw new ArgumentNullException(nameof(keyPath));

        if (string.IsNullOrWhiteSpace(valueName)) throw new ArgumentNullException(nameof(valueName));

        var key = Registry.LocalMachine.CreateSubKey(keyPath)!;
        // An int is written as a DWORD, readable by GetIntKeyValue.
        key.SetValue(valueName, valueToSet);
    }
}
