/*
 * Turns a JobData entity into rows of CRecord values, one inner sequence per row.
 */
using FoxCentral.Integration.Models;

namespace FoxCentral.Web.Coordinators;

public interface IJobDataCoordinator
{
    IEnumerable<IEnumerable<CRecord>> BuildCRows(FoxCentral.Domain.JobData jobData);
}
