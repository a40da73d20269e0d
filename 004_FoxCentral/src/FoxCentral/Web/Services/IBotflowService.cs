/*
 * Declares the botflow operations: creation that returns an int, schema lookup by job id, a
 * synchronous variables check, and two overloads that report run data from either a DTO or a job
 * and return an HTTP status code.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using System.Net;

namespace FoxCentral.Web.Services
{
    public interface IBotflowService
    {
        Task<int> CreateBotflowWithUniqueName(string botflowName, object botflow, string userName);

        Task<JobSchemaViewModel> GetJobSchema(int jobId);

        bool DoesProjectHaveVariables(int botflowId);

        Task<HttpStatusCode> SendBotflowRunDataToLicenseServer(BotflowRunDataDto runDataDto);

        Task<HttpStatusCode> SendBotflowRunDataToLicenseServer(Job jobWithProject);
    }
}
