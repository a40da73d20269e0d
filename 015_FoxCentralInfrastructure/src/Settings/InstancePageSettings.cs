/*
 * Holds a page size that must be positive; assigning zero or a negative value throws
 * ArgumentException.
 */
using System;

namespace FoxCentral.Infrastructure.Settings;

public class InstancePageSettings
{
    private int _pageSize;

    public int PageSize
    {
        get { return _pageSize; }
        set
        {
            if (value <= 0)
            {
                throw new ArgumentException("Page size is invalid");
            }
            _pageSize = value;
        }
    }
}
