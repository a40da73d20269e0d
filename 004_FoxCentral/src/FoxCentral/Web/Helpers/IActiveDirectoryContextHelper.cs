/*
 * Looks up a user's name and details in the directory, optionally through a caller-supplied
 * PrincipalContext so that several lookups can share one context.
 */
using System.DirectoryServices.AccountManagement;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Helpers;

public interface IActiveDirectoryContextHelper
{
    (string FirstName, string LastName) GetUserFullName(string username);
    UserInfoDto GetUserInfo(string username);
    UserInfoDto GetUserInfo(string username, PrincipalContext principalContext);
}
