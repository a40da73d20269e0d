/*
 * Marks a CVariable as an input variable without adding any members.
 */
namespace FoxCentral.Domain
{
    public class InputVariable : CVariable { }
}
