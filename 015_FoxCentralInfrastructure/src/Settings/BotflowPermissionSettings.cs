/*
 * Holds a permission set limit whose setter rejects zero or negatives with ArgumentException; the
 * field stays 0 until a value is assigned.
 */
using System;

namespace FoxCentral.Infrastructure.Settings;

public class BotflowPermissionSettings
{
    private int _permissionSetLimit;
    public int PermissionSetLimit
    {
        get { return _permissionSetLimit; }
        set
        {
            if (value <= 0)
            {
                throw new ArgumentException("Permission set limit is invalid");
            }
            _permissionSetLimit = value;
        }
    }
}
