/*
 * Adds nothing to CVariable and serves as its own domain type.
 */
using FoxCentral.Integration.Models;

namespace FoxCentral.Domain
{
    public class OutputVariable : CVariable
    {
    }
}
