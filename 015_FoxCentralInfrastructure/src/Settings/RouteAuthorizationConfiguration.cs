/*
 * Holds a list of admin user names, which stays null when the key is absent.
 */
using System.Collections.Generic;

namespace FoxCentral.Infrastructure.Settings;

public class RouteAuthorizationConfiguration
{
    public List<string> AdminUsers { get; set; }
}
