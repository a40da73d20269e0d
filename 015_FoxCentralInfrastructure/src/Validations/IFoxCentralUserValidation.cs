/*
 * Contract to check asynchronously whether a username is already taken.
 */
using FoxCentral.Infrastructure.Repositories;
using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Validations;

public interface IFoxCentralUserValidation
{
    Task<bool> UserAlreadyExists(string username);
}
