/*
 * Registers the mappers with the Autofac container so that classes can take a mapper by its
 * interface instead of constructing it. Most registrations expose a concrete mapper as a closed
 * IMapper<TSource, TTarget>, so the source and target type pair is the lookup key and each pair
 * must map to one class. A second registration of the same pair would replace the first for single
 * resolutions. No lifetime is given, so Autofac's default applies and each resolve builds a new
 * instance.
 */
using Autofac;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using FoxCentral.Web.Models;
using NorroVex;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Mappers;

/// <summary>
/// Autofac module for mappers.
/// </summary>
public class MapperModule : Module
{
    /// <inheritdoc/>
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterType<CVarDataTypeToJSchemaTypeMapper>().As<IMapper<NorroVex.CVar.genmVariableDataType, JSchemaType>>();
        builder.RegisterType<CVarToJSchemaMapper>().As<IMapper<NorroVex.CVar, JSchema>>();
        builder.RegisterType<CVariablesToJOBjectMapper>().As<IMapper<IEnumerable<Domain.CVariable>, JObject>>();
        builder.RegisterType<CVariableViewModelToInputVariableMapper>().As<IMapper<CVariableViewModel, InputVariable>>();
        builder.RegisterType<JobToJobViewModelMapper>().As<IMapper<Domain.Job, JobViewModel>>();
        builder.RegisterType<HttpResponseToCallbackEventMapper>().As<IMapper<HttpResponseMessage, NwcCallbackEvent>>();
        builder.RegisterType<BotToAssignedBotMapper>().As<IMapper<Domain.Bot, AssignedBotViewModel>>();
        builder.RegisterType<BotMachineToAssignedBotMapper>().As<IMapper<Domain.BotMachine, AssignedBotViewModel>>();
        builder.RegisterType<FoxCentralUserToViewModelMapper>().As<IMapper<Domain.FoxCentralUser,UserViewModel>>();
        builder.RegisterType<ProjectToBotflowViewModelMapper>().As<IMapper<Project, BotflowViewModel>>();
        builder.RegisterType<X509ToViewModelMapper>().As<IMapper<X509Certificate2, X509CertificateViewModel>>();
        builder.RegisterType<BotToStatusDisplayMapper>().As<IMapper<Bot, StatusDisplayViewModel>>();
        builder.RegisterType<AssignedBotToStatusDisplayMapper>().As<IMapper<AssignedBotViewModel, StatusDisplayViewModel>>();
        builder.RegisterType<JobToRunDataMapper>().As<IMapper<Job, BotflowRunData>>();
        // ProjectToDeletedDataMapper needs IDomainHelper, and ScheduleToScheduleDtoMapper needs
        // IScheduleHelper. Autofac resolves these constructor arguments from the same container,
        // so resolving either mapper fails unless those services are registered too.
        builder.RegisterType<ProjectToDeletedDataMapper>().As<IMapper<Project, BotflowDeletedData>>();
        builder.RegisterType<RunDataDtoMapper>().As<IMapper<BotflowRunDataDto, BotflowRunData>>();
        // JSchemaToJobSchemaViewModelMapper sits in the Web mappers yet targets JobSchemaDto, so
        // consumers must ask for IMapper<JSchema, JobSchemaDto>, not a view model type.
        builder.RegisterType<JSchemaToJobSchemaViewModelMapper>().As<IMapper<JSchema, JobSchemaDto>>();
        builder.RegisterType<FoxCentralUserToFullUserViewModelMapper>().As<IMapper<Domain.FoxCentralUser, FullUserViewModel>>();
        builder.RegisterType<FullUserViewToFoxCentralUserModelMapper>().As<IMapper<FullUserViewModel, Domain.FoxCentralUser>>();
        builder.RegisterType<FoxCentralUserListToFullUserViewModelListMapper>().As<IMapper<List<Domain.FoxCentralUser>, List<FullUserViewModel>>>();
        builder.RegisterType<BotToRpaBotDtoMapper>().As<IMapper<Bot,RpaBotDto>>();
        builder.RegisterType<JobToJobBotflowDetailDtoMapper>().As<IMapper<Job, JobBotflowDetailDto>>();
        builder.RegisterType<CVarListToInputVariableDtoListMapper>().As<IMapper<List<CVar>, List<InputVariableDto>>>();
        builder.RegisterType<ScheduleToScheduleDtoMapper>().As<IMapper<Domain.Schedule, ScheduleDto>>();
        builder.RegisterType<JobInstanceToInstanceDtoMapper>().As<IJobInstanceToInstanceDtoMapper>();
        builder.RegisterType<JobInstanceToInstanceDetailDtoMapper>().As<IJobInstanceToInstanceDetailDtoMapper>();
        // WorkItemToInstanceActivityDtoMapper is exposed through its own interface; its Map takes
        // the instance status, bot name and bot status besides the work item, unlike the
        // one-argument Map of the IMapper implementations here.
        builder.RegisterType<WorkItemToInstanceActivityDtoMapper>().As<IWorkItemToInstanceActivityDtoMapper>();
        builder.RegisterType<JobToJobBotflowDtoMapper>().As<IMapper<Job, JobBotflowDto>>();
        builder.RegisterType<JobToUpdateNameDataMapper>().As<IMapper<Domain.Job, BotflowUpdateNameData>>();
        builder.RegisterType<JobToUpdateDeletedDataMapper>().As<IMapper<Domain.Job, BotflowUpdateDeletedData>>();
        builder.RegisterType<ProjectToPublishedDataMapper>().As<IMapper<Project, BotflowPublishedData>>();
        // The static WorkEventMapper and WorkItemMapper are not registered; they are called
        // directly.
        builder.RegisterType<AuditLogEventMapper>().As<IAuditLogEventMapper>();
    }
}
