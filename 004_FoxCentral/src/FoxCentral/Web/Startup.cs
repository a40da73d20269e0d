using System.Diagnostics.CodeAnalysis;
using System.Net;
using System.Runtime.Versioning;
using System.Security.AccessControl;
using Autofac;
using Autofac.Extensions.DependencyInjection;
using MireNix.CsvReader;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Authentication;
using FoxCentral.Infrastructure.Common.Helpers;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Common.Settings;
using FoxCentral.Infrastructure.Common.Wrappers;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.DataServices.Components;
using FoxCentral.Web.DataServices.Components.DataSetRecords;
using FoxCentral.Web.DataServices.Components.JobData;
using FoxCentral.Web.DataServices.Components.SelectLists;
using FoxCentral.Web.DataServices.Components.SelectLists.BotFlow;
using FoxCentral.Web.DataServices.Components.SelectLists.Bot;
using FoxCentral.Web.DataServices.Components.SelectLists.DataSet;
using FoxCentral.Web.DataServices.Entities;
using FoxCentral.Web.DataServices.Entities.JobData;
using FoxCentral.Web.DataServices.Entities.Jobs;
using FoxCentral.Web.Analytics.Configuration;
using FoxCentral.Web.Extensions;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Middleware;
using FoxCentral.Web.Services;
using FoxCentral.Web.Services.Licensing;
using FoxCentral.Web.SignalR;
using FoxCentral.Web.StateManagement;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http.Connections;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.FeatureManagement;
using HealthChecks = Microsoft.AspNetCore.Diagnostics.HealthChecks;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.AspNetCore.Diagnostics;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.SignalR;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Configuration.UserSecrets;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Cors.Infrastructure;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Routing;
using System;
using Microsoft.AspNetCore.Mvc.Abstractions;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.AspNetCore.DataProtection;
using Newtonsoft.Json;
using Swashbuckle.AspNetCore.SwaggerUI;
using System.Linq;
using Microsoft.Extensions.FileProviders;
using System.Management;
using Microsoft.Extensions.ObjectPool;
using System.Threading;

namespace FoxCentral.Web
{
    /// <summary>
    /// Host startup class whose members are called by the hosting runtime rather than by
    /// application code, so most of the work here depends on the order the host uses:
    /// ConfigureServices, then ConfigureContainer, then Configure.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class Startup
    {
        #region TestingOverrides

        /// <summary>
        /// Used during integration testing to override presentation layer registrations.
        /// </summary>
        /// <remarks>
        /// Basically allow presentation layer registrations in
        /// <see cref="ConfigureContainer(ContainerBuilder)"/> to be overriden
        /// as it is last there.  This allows for dependencies to be captured
        /// at the Application/Presentation Level to be stubbed out or for other
        /// purposes.  You should not described before the <see cref="ConfigureContainer(ContainerBuilder)"/>
        /// method is called.
        /// </remarks>
        internal static Action<ContainerBuilder> IntegrationTestOverrides;

        #endregion

        /// <summary>
        /// Built from a LoggerFactory the constructor creates itself, because the dependency
        /// injection container does not exist yet while ConfigureServices runs.
        /// </summary>
        private readonly ILoggerFactory loggerFactory;
        /// <summary>
        /// Used by the registration-time helpers; Configure declares its own local logger from the
        /// injected factory, which hides this field inside that method.
        /// </summary>
        private readonly ILogger<Startup> logger;

        /// <summary>
        /// Used to choose the development-only middleware and the local data protection path.
        /// </summary>
        public IWebHostEnvironment Environment { get; }

        /// <summary>
        /// Read directly to bind sections for the registry copy, the encryption switch and the
        /// Swagger setup.
        /// </summary>
        public IConfiguration Configuration { get; }
        /// <summary>
        /// Starts false and is set only by AddDataProtection from the result of the managed data
        /// protection setup; Configure reads it later, so it carries that result from the
        /// registration stage into the pipeline stage.
        /// </summary>
        private bool shouldSetUseApplicationName { get; set; }


        public Startup(IConfiguration configuration, IWebHostEnvironment environment)
        {
            // A new factory is made here instead of being injected, so these loggers are separate
            // from the ones the host configures.
            loggerFactory = new LoggerFactory();
            Environment = environment;
            Configuration = configuration;
            logger = loggerFactory.CreateLogger<Startup>();
            shouldSetUseApplicationName = false;
        }

        public virtual void ConfigureServices(IServiceCollection services)
        {
            // Each call copies one configuration section into the registry on its own; a missing
            // or unreadable section makes only that call return without writing, while a failed
            // registry write is not caught and leaves ConfigureServices.
            UpdateRegistryConfig("proxyServerAddress");
            UpdateRegistryConfig("botVpnIpAddress");
            UpdateRegistryConfig("botflowPermissionSetLimit");
            UpdateRegistryConfig("instancePageSize");
            // Framework services go first, then application services, then data protection, which
            // is the step that sets the flag Configure later reads.
            AddFrameworkServices(services);
            RegisterApplicationDependencies(services);
            AddDataProtection(services);
            // Registered scoped so Configure can take it as a parameter and run the startup
            // licensing sync.
            services.AddScoped<LicensingSyncService>();
        }
        /// <summary>
        /// Called by the Autofac integration after ConfigureServices, so modules registered here
        /// can replace earlier registrations.
        /// </summary>
        public void ConfigureContainer(ContainerBuilder builder)
        {
            // The test override delegate is invoked after this module, and in Autofac the last
            // registration for a service is the one resolved, so stubs supplied by tests take
            // precedence over WebModule.
            builder.RegisterModule<WebModule>();

            // Allow for overrides via delegate if the IntegrationTestOverrides are set.
            IntegrationTestOverrides?.Invoke(builder);
        }

        /// <summary>
        /// Every parameter after env is resolved from the built container, so each of them has to
        /// be registered during the earlier stages or the host cannot call this method. The method
        /// first arranges middleware, where order decides what each request passes through, and
        /// then runs the startup tasks.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public virtual void Configure(
            IApplicationBuilder app,
            IWebHostEnvironment env,
            IRootAdminCheckingHelper rootAdminCheckingHelper,
            ICertificateService certificateService,
            IRazorUpgradeHelper razorUpgradeHelper,
            ILicenseChangeHelper licenseChangeHelper,
            RpaStartupConfiguration currentStartupConfiguration,
            IBotService botService,
            IBotflowNameUpgradeHelper botflowNameUpgradeHelper,
            IStartupFlagsHelper startupFlagsHelper,
            IProductVersionHelper productVersionHelper,
            IApplicationInfoService applicationInfoService,
            IRegistryHelper registryHelper,
            ILoggerFactory loggerFactory,
            BuildSettings buildSettings,
            ISqlConfigurationProvider sqlConfigurationProvider,
            ILicenseAPIKeyProvider licenseAPIKeyProvider,
            LicensingSyncService licensingSyncService
        )
        {
            // If Debug show error details, otherwise return general error 
            if (env.IsDevelopment())
            {
                // The exception handler re-runs the failed request against this path, so a
                // matching endpoint has to exist for error details to be returned.
                app.UseExceptionHandler("/error-development");
            }
            else
            {
                app.UseExceptionHandler("/error");
                // HSTS is added only outside development, alongside the general error path.
                app.UseHsts();
            }

            // Placed before the domain and connection middleware, so a request to /health is
            // answered there and never reaches those checks.
            app.UseHealthChecks("/health");
            // UseDefaultFiles only rewrites a directory request to its default file, so it must
            // come before UseStaticFiles, which then serves that file and ends the request.
            app.UseDefaultFiles();
            app.UseStaticFiles();
            app.UseCookiePolicy();

            // Domain checks are only needed when the service is not hosted on localhost
            if (!currentStartupConfiguration.ServiceUrl.Equals("localhost", StringComparison.OrdinalIgnoreCase))
            {
                app.UseMiddleware<DomainCheckingMiddleware>();
            }
            // Added in every environment, after the optional domain check.
            app.UseMiddleware<RpaApiConnectionMiddleware>();

            // Checks the Environment property captured by the constructor rather than the env
            // parameter used above.
            if (Environment.IsDevelopment())
            {
                // Use CORS for development purposes
                app.UseCors("SpaPolicy");
                // Exclude caching on API calls in development
                app.UseMiddleware<DoNotCacheMiddleware>();
                // Use windows authentication
                app.UseMiddleware<WindowsAuthAndAnonymousSetUpMiddleware>();
            }

            // Swagger is added in every environment, not only in development.
            app.UseSwagger();
            app.UseSwaggerUI(c =>
                {
                    // Show which build version the Swagger API version number corresponds to instead of 1.0
                    c.SwaggerEndpoint($"/swagger/{buildSettings.BuildVersion}/swagger.json", "RPA Central API");
                }
            );

            // UseCors and UseAuthorization sit between UseRouting and UseEndpoints so they can see
            // the endpoint chosen by routing and its metadata; moving them outside that span stops
            // endpoint-level CORS and authorization attributes from being applied.
            app.UseRouting(); 
            // PingPolicy is applied to every routed request here; in development SpaPolicy was
            // already applied earlier in the pipeline.
            app.UseCors("PingPolicy");
            app.UseAuthorization();

            app.UseEndpoints(endpoints =>
                                 {
                                     // Server-sent events are left out, so hub clients connect
                                     // with WebSockets or fall back to long polling.
                                     const HttpTransportType desiredTransports = HttpTransportType.WebSockets |
                                                                                 HttpTransportType.LongPolling;

                                     endpoints.MapControllers();
                                     endpoints.MapHub<FoxHub>("/foxhub", options => { options.Transports = desiredTransports; });
                                     // Requests that match no other endpoint and whose path does
                                     // not look like a file name go to the Index action of the
                                     // Fallback controller.
                                     endpoints.MapFallbackToController("Index", "Fallback");
                                 });

            // Ensure that Administrators configured to the appsettings.json exist in the database
            EnsureRootAdminsExistInDB(rootAdminCheckingHelper);

            // Create or use an existing certificate for HTTPS
            certificateService.CreateAutoGeneratedCertificate();

            // Uses the injected factory, so these messages go to the host's configured logging
            // providers rather than to the constructor's factory.
            var logger = loggerFactory.CreateLogger<Startup>();

            // Resolves DB differences when upgrading from Razor
            try
            {
                // Each startup task blocks with GetAwaiter().GetResult() and has its own try
                // block, so a failure in one is logged and the next one still runs, in the order
                // written.
                razorUpgradeHelper.ResolveDBDifferencesForRazorUpgrade().GetAwaiter().GetResult();
            }
            catch (Exception)
            {
                // The exception object is not passed to the logger, so only this fixed message is
                // recorded and the original error details are lost.
                logger.LogError("Failed to resolve DB differences when upgrading from Razor.");
            }

            // Handle data migration for botflow names
            try
            {
                botflowNameUpgradeHelper.ResolveDBDifferencesForBotflowNameUpgrade().GetAwaiter().GetResult();
            }
            catch (Exception)
            {
                logger.LogError("Failed to update botflow names from guids.");
            }

            // Handle data migration from startupFlags
            try
            {
                startupFlagsHelper.HandleUpdatesFromStartupFlags().GetAwaiter().GetResult();
            }
            catch (Exception)
            {
                logger.LogError("Failed to update based on startupFlags");
            }

            // Handle updates to DB for bot after restarting service
            try
            {
                // Runs after the three migration steps above and before the license steps below.
                botService.CheckBotVersionAndSetNeedsUpgrade().GetAwaiter().GetResult();
            }
            catch (Exception)
            {
                logger.LogError("Failed to check bot version at start up.");
            }

            // Handle updates to permissions when license type changes
            try
            {
                // The license type change is handled before the edition update that follows.
                licenseChangeHelper.DetectAndHandleLicenseChange().GetAwaiter().GetResult();
            }
            catch (Exception)
            {
                logger.LogError("Failed to handle DB updates when license type changes.");
            }

            // Handle updates to the license edition
            try
            {
                licenseChangeHelper.UpdateLicenseEdition().GetAwaiter().GetResult();
            }
            catch (Exception)
            {
                logger.LogError("Failed to update license edition at start up.");
            }

            // Handle the initialization and update of product version
            try
            {
                productVersionHelper.UpdateRpacVersion().GetAwaiter().GetResult();
            }
            catch (Exception)
            {
                logger.LogError("Failed to update product version at start up.");
            }

            // Set only when managed data protection ran and returned true; the local development
            // path leaves it false.
            if (shouldSetUseApplicationName)
            {
                try
                {
                    applicationInfoService.SetUseApplicationName().GetAwaiter().GetResult();
                }
                catch (Exception)
                {
                    logger.LogError("Failed to set use application name at start up.");
                    // The only startup task whose failure is rethrown, so a failure here stops the
                    // host from starting.
                    throw;
                }
            }


            // Adding SQL Config value to Registry:
            try
            {
                // When no SQL configuration is stored, Express is written first, so the read that
                // follows always has a value to return.
                if (!registryHelper.IsSqlConfigSet())
                {
                    registryHelper.SaveSqlConfig(SqlConfiguration.Express);
                }
                SqlConfiguration sqlConfig = registryHelper.GetSqlConfiguration();
                if (sqlConfig == SqlConfiguration.Express)
                {
                    logger.LogInformation("RPA Central Database Info SQL Experess");
                }
                else
                {
                    // Only the first item of the tuple returned by the provider is added to the
                    // log message.
                    logger.LogInformation("RPA Central Database Info SQL Server " + sqlConfigurationProvider.GetRpacDbServerInfo().Item1);
                }
            }
            catch (Exception)
            {
                logger.LogError("Failed to set SQL config at start up.");
            }

            try
            {
                // Read from the provider passed in; an empty or whitespace key means the sync is
                // skipped with a warning instead of being attempted.
                var apiKey = licenseAPIKeyProvider.GetAPIKey();

                if (string.IsNullOrWhiteSpace(apiKey))
                {
                    logger.LogWarning("Licensing API key is not set; skipping startup sync.");
                }
                else
                {
                    logger.LogInformation("Running Licensing sync...");
                    // CancellationToken.None means the sync cannot be cancelled, and startup waits
                    // until it finishes or throws.
                    licensingSyncService.SyncAllAsync(apiKey, CancellationToken.None).GetAwaiter().GetResult();
                    logger.LogInformation("Licensing sync completed successfully.");
                }
            }
            catch (Exception ex)
            {
                // Unlike the earlier steps, this one logs the exception itself; startup still
                // continues after a failed sync.
                logger.LogError(ex, "Licensing sync failed at startup.");
            }
        }

        /// <summary>
        /// Registers the framework services that the pipeline in Configure relies on: health
        /// checks, SignalR, CORS policies, authentication, authorization policies, controllers and
        /// Swagger.
        /// </summary>
        private void AddFrameworkServices(IServiceCollection services)
        {
            logger.LogDebug("Enabling Feature Management");
            services.AddFeatureManagement();

            logger.LogDebug("Adding Health Check");
            services.AddHealthChecks();

            logger.LogDebug("Adding SignalR");
            // SignalR uses the Newtonsoft protocol, matching the Newtonsoft serializer used for
            // controllers below.
            services.AddSignalR().AddNewtonsoftJsonProtocol();

            logger.LogDebug("Setting Cookie Policy");
            services.Configure<CookiePolicyOptions>(options => {
                // Because every request is treated as needing consent, the cookie policy
                // middleware holds back non-essential cookies until consent is given.
                options.CheckConsentNeeded = context => true;
                options.MinimumSameSitePolicy = Microsoft.AspNetCore.Http.SameSiteMode.None;
            });

            logger.LogDebug("Adding Cors Support");
            // Defines the two named policies applied in Configure: PingPolicy allows only GET from
            // any origin without credentials, and SpaPolicy allows any method and header from any
            // origin with credentials.
            services.AddCors(options =>
                                 {
                                     // Enable Anonymous CORS policy
                                     options.AddPolicy("PingPolicy", builder => builder
                                          .SetIsOriginAllowed(host => true)
                                          .WithMethods(HttpMethods.Get)
                                          .AllowAnyHeader());

                                    // Enable Windows Authenticated CORS policy
                                    options.AddPolicy("SpaPolicy", builder => builder
                                          .SetIsOriginAllowed(host => true)
                                          .AllowAnyMethod()
                                          .AllowCredentials()
                                          .AllowAnyHeader());
                                 });


            logger.LogDebug("Setting up windows auth");
            // Sets "Windows" as the default authentication scheme name.
            services.AddAuthentication("Windows");

            logger.LogDebug("Enabling authorization policies");
            // Each policy holds a single requirement built with a boolean argument; NotBotEdition
            // and NotStandardEdition pass false, and all the others pass true. The handlers that
            // evaluate these requirements decide what that argument means.
            services.AddAuthorization(options =>
                                          {
                                              options.AddPolicy("Administrator", policy => policy.Requirements.Add(new AdminRequirement(true)));
                                              options.AddPolicy("ParticipantOrAdmin", policy => policy.Requirements.Add(new IsParticipantOrAdminRequirement(true)));
                                              options.AddPolicy("DesignerOrAdmin", policy => policy.Requirements.Add(new IsDesignerOrAdminRequirement(true)));
                                              options.AddPolicy("ValidLicense", policy => policy.Requirements.Add(new RequiresValidLicenseRequirement(true)));
                                              options.AddPolicy("Enabled", policy => policy.Requirements.Add(new IsEnabledUserRequirement(true)));
                                              options.AddPolicy("NotBotEdition", policy => policy.Requirements.Add(new IsBotEditionRequirement(false)));
                                              options.AddPolicy("NotStandardEdition", policy => policy.Requirements.Add(new IsStandardEditionRequirement(false)));
                                          });

            services.AddControllers().AddNewtonsoftJson();

            // Registers IHttpContextAccessor so that class libraries, like NorroVex, can access the HttpContext
            services.AddHttpContextAccessor();

            logger.LogDebug("Adding Swagger Support");
            // Takes the whole configuration; the document it produces is the one the Swagger UI
            // endpoint in Configure points to.
            services.AddSwaggerDocs(Configuration);
            
        }

        /// <summary>
        /// Registers application services, mostly as transient factory lambdas, so each resolution
        /// builds a new instance from the FoxCentralContext resolved in the same scope.
        /// </summary>
        private void RegisterApplicationDependencies(IServiceCollection services)
        {
            logger.LogDebug("Building list services");
            // Each of these three calls registers four services for one entity type, taking its
            // query from the matching FoxCentralContext set: Bots, JobData or Projects.
            RegisterSelectListServices<Bot, EnabledBotSelectListServiceFactory, IJobViewModel, EnabledBotViewModelSelectListServiceFactory>(services,
                svc => svc.GetService<FoxCentralContext>().Bots
            );

            RegisterSelectListServices<JobData, DataSetSelectListServiceFactory, IJobViewModel, DataSetViewModelSelectListServiceFactory>(services,
                svc => svc.GetService<FoxCentralContext>().JobData
            );

            RegisterSelectListServices<Project, BotFlowSelectListServiceFactory, IJobViewModel, BotFlowViewModelSelectListServiceFactory>(services,
                svc => svc.GetService<FoxCentralContext>().Projects
            );

            #region Select lists
            // ColumnOptionsComponentLoader is registered again for the same interface under
            // Components; Microsoft dependency injection resolves the last registration when a
            // single instance is requested.
            services.AddTransient<IComponentLoader<IJobDataColumnOptionsViewModel, IDataSetGridComponent>, ColumnOptionsComponentLoader>();
            services.AddTransient<IComponentLoader<IJobDropdownComponent, IJobViewModel>, JobDropdownComponentLoader>();
            services.AddSingleton<IUserRoleSelectListFactory, UserRoleSelectListFactory>();
            services.AddTransient<IComponentLoader<IDataTypeSelectComponent, IJobDataColumnOptionsViewModel>, DataTypeSelectComponentLoader>();
            #endregion

            #region Components

            // Built through a factory lambda because the loader needs both the database context
            // and an ICsvReader passed to its builder.
            services.AddTransient<IComponentLoader<IDataSetGridComponent, IJobDataHeadersModel>>(
                x => DataSetGridComponentLoaderFactory.Build(
                        x.GetService<FoxCentralContext>(),
                        x.GetService<ICsvReader>()
                    )
                );
            services.AddTransient<IComponentLoader<IJobDataColumnOptionsViewModel, IDataSetGridComponent>, ColumnOptionsComponentLoader>();

            #endregion

            #region Services
            // The select and upload creation services are built from the same factory class with
            // the same two dependencies and differ only in the builder method called.
            services.AddTransient<IEntityCreationService<IJobDataSelectViewModel>>(
                x => JobDataServiceFactory.BuildSelectService(
                        x.GetService<FoxCentralContext>(),
                        x.GetService<IStateManagerClient>()
                    )
                );

            services.AddTransient<IEntityCreationService<IJobDataUploadViewModel>>(
                x => JobDataServiceFactory.BuildUploadService(
                        x.GetService<FoxCentralContext>(),
                        x.GetService<IStateManagerClient>()
                    )
                );

            services.AddTransient<IEntityCreationService<IJobEditViewModel>>(
                x => JobCreationServiceFactory.Build(
                        x.GetService<FoxCentralContext>(),
                        x.GetService<IStateManagerClient>()
                    )
                );

            services.AddTransient<IEntityUpdateService<IJobEditViewModel>>(
                x => JobUpdateServiceFactory.Build(x.GetService<FoxCentralContext>())
                );

            // Two fetch services for the same view model are kept apart by key type: an int key
            // uses the ordinary fetch factory and a string key uses the fetch-by-name factory.
            services.AddTransient<IEntityFetchService<int, IJobEditViewModel>>(
                x => JobFetchServiceFactory.Build(x.GetService<FoxCentralContext>())
                );

            services.AddTransient<IEntityFetchService<string, IJobEditViewModel>>(
                x => FetchJobByNameServiceFactory.Build(x.GetService<FoxCentralContext>())
                );

            services.AddTransient<IEntityUpdateService<IJobDataHeadersModel>>(
                x => JobDataServiceFactory.BuildUpdateHeadersService(x.GetService<FoxCentralContext>())
                );

            services.AddTransient<IEntityUpdateService<IJobDataColumnOptionsViewModel>>(
                x => JobDataServiceFactory.BuildUpdateColumnOptionsService(x.GetService<FoxCentralContext>())
                );

            services.AddTransient<IEntityFetchService<int, IJobDataColumnOptionsViewModel>>(
                x => JobDataServiceFactory.BuildFetchColumnOptionsService(x.GetService<FoxCentralContext>())
                );

            #endregion
        }

        /// <summary>
        /// Registers a factory type for the entity and for its view model, plus a service built by
        /// each factory. For Bot, resolving SelectListService&lt;Bot&gt; resolves
        /// EnabledBotSelectListServiceFactory and calls BuildSelectListService with the Bots query
        /// from the context.
        /// </summary>
        private void RegisterSelectListServices<TEntity, TSelectListServiceFactory, TViewModel, TViewModelSelectListServiceFactory>(
            IServiceCollection services,
            Func<IServiceProvider, IQueryable<TEntity>> queryableBuilder)
            where TSelectListServiceFactory : class, ISelectListServiceFactory<TEntity>
            where TViewModelSelectListServiceFactory : class, IViewModelSelectListServiceFactory<TEntity, TViewModel>
        {
            services.AddTransient<ISelectListServiceFactory<TEntity>, TSelectListServiceFactory>();
            services.AddTransient<SelectListService<TEntity>>(
                svc => svc.GetService<ISelectListServiceFactory<TEntity>>().BuildSelectListService(
                    queryableBuilder(svc)
                )
            );


            services.AddTransient<IViewModelSelectListServiceFactory<TEntity, TViewModel>, TViewModelSelectListServiceFactory>();
            // Unlike the entity service, the view model service is built without a query argument.
            services.AddTransient<ViewModelSelectListService<TEntity, TViewModel>>(
                svc => svc.GetService<IViewModelSelectListServiceFactory<TEntity, TViewModel>>().BuildSelectListService()
            );

        }

        /// <summary>
        /// Chooses local or managed data protection and the matching analytics storage, and turns
        /// licensing failures into one of three outcomes: clear stored keys and continue, rethrow
        /// to stop startup, or log and continue.
        /// </summary>
        private void AddDataProtection(IServiceCollection services)
        {
            logger.LogDebug($"Setting up data encryption");
            try
            {
                // A missing Encryption:UseLocal key binds to false, so outside development, or
                // without the key set, the managed path is taken.
                bool useLocalDataProtect = Configuration.GetValue<bool>("Encryption:UseLocal");
                if (Environment.IsDevelopment() && useLocalDataProtect)
                {
                    logger.LogDebug($"Setting up dev data encryption");
                    services.AddDevelopmentDataProtection();
                    logger.LogInformation($"Using local encryption certificate");
                    logger.LogDebug($"Setting up development Analytics InMemory Storage Provider");
                    services.AddDevelopmentAnalytics();
                }
                else
                {
                    logger.LogDebug($"Setting up managed certificate encryption");
                    // Blocks on the asynchronous setup; its boolean result becomes the flag
                    // Configure reads. If this call throws, the AddAnalytics call below is never
                    // reached.
                    this.shouldSetUseApplicationName = services.AddDataProtection(Configuration, loggerFactory).GetAwaiter().GetResult();
                    logger.LogInformation($"Using managed certificates");
                    logger.LogDebug($"Setting up Analytics Encrypted Storage Provider");
                    services.AddAnalytics();
                }
            }
            catch (LicensingApiHttpException httpEx)
            {
                logger.LogWarning($"Unable to authenticate with licensing api");
                // The two status checks are separate: 401 clears keys and continues, 500 rethrows,
                // and any other status code, such as 403, only logs the warning and lets startup
                // continue.
                if (httpEx.StatusCode == HttpStatusCode.Unauthorized)
                {
                    // Unauthorized could mean the system is not activated, so the api key was cleared
                    logger.LogDebug($"Unauthorized by licensing API. Attempting to clear key to allow reactivation");
                    ClearProductKey();
                }
                if (httpEx.StatusCode == HttpStatusCode.InternalServerError)
                {
                    logger.LogCritical($"Unable to start RPA central. Could not retrieve certificates from Licensing API");
                    // Rethrowing from ConfigureServices stops the host from starting.
                    throw;
                }
            }
            catch (LicenseNotInstalledException)
            {
                logger.LogDebug("License API Key/Product Key not set");
                // A missing license is handled like an unauthorized response: any stored keys are
                // cleared and startup continues.
                ClearProductKey();
                logger.LogWarning($"No license found during startup");
            }
            catch (Exception ex)
            {
                // Any other exception is logged as critical and rethrown, which ends startup.
                logger.LogCritical(ex, "Unexpected exception during data protection setup");
                throw;
            }
        }
        /// <summary>
        /// Creates the providers directly because it runs during service registration, before the
        /// container can supply them.
        /// </summary>
        private void ClearProductKey()
        {
            ILicenseAPIKeyProvider licenseAPIKeyProvider = new LicenseAPIKeyProvider();

            // Each key is cleared only when it is currently set, so calling this when neither key
            // is stored does nothing but return.
            if (licenseAPIKeyProvider.IsSet())
            {
                logger.LogWarning($"Clearing licensing API Key");
                licenseAPIKeyProvider.Clear();
            }

            IProductKeyProvider productKeyProvider = new ProductKeyProvider();

            if (productKeyProvider.IsSet())
            {
                // Clear the Product key when you can't authenticate with the API
                logger.LogWarning($"Clearing product key");

                productKeyProvider.Clear();
            }
        }

        /// <summary>
        /// Ensures that configured root administrators from appsettings.json are present in the Database
        /// </summary>
        /// <param name="helper"></param>
        private void EnsureRootAdminsExistInDB(IRootAdminCheckingHelper helper)
        {
            // If the admin users are not configured in settings, the database check is skipped;
            // neither failure throws, so startup continues either way.
            if (!helper.EnsureAdminUsersConfiguredInAppSettings())
            {
                logger.LogCritical("Root admins are not configured in appsettings.json");
                return;
            }

            if (!helper.EnsureAdminUsersExistInDB())
            {
                logger.LogCritical("Failed to ensure that Admin users exist in database");
            }
        }

        /// <summary>
        /// Writes a configuration value to the registry
        /// </summary>
        /// <param name="key">Identifier for the field</param>
        private void UpdateRegistryConfig(string key)
        {
            // An empty key returns before any configuration is read or registry path is built.
            if (string.IsNullOrWhiteSpace(key))
            {
                // key is required
                return;
            }

            RpaRegistryPathConfiguration registryPathConfiguration;
            try
            {
                // A binding exception is swallowed and nothing is written; Get returns null when
                // the section is missing, which the check below also handles.
                registryPathConfiguration = this.Configuration.GetSection("RpaRegistryPathConfiguration").Get<RpaRegistryPathConfiguration>();
            }
            catch
            {
                return;
            }
            
            // Both Manufacturer and AppName must be present, since together they form the key
            // path.
            if (registryPathConfiguration == null || string.IsNullOrWhiteSpace(registryPathConfiguration.Manufacturer) || string.IsNullOrWhiteSpace(registryPathConfiguration.AppName))
            {
                return;
            }
            // With Manufacturer "M" and AppName "A" the path is "Software\WOW6432Node\M\A"; every
            // value below is written under this one key.
            var baseKeyPath = $"Software\\WOW6432Node\\{registryPathConfiguration.Manufacturer}\\{registryPathConfiguration.AppName}";
            // Chosen at runtime, so off Windows the same values go to the file-backed wrapper
            // instead of the registry.
            IRegistryWrapper registryWrapper = OperatingSystem.IsWindows() ? new RegistryWrapper() : new FileRegistryWrapper();

            switch (key)
            {
                case "proxyServerAddress":
                {
                    ProxyServerSettings? proxyServerConfiguration;
                    try
                    {
                        proxyServerConfiguration = this.Configuration.GetSection("ProxyServerSettings").Get<ProxyServerSettings>();
                    }
                    catch
                    {
                        return;
                    }

                    if (proxyServerConfiguration == null)
                    {
                        return;
                    }

                    // An empty address writes empty strings to both proxy values, so a stored
                    // proxy is cleared rather than left in place.
                    if(string.IsNullOrWhiteSpace(proxyServerConfiguration.Address))
                    {
                        SetRegistryValue(registryWrapper, baseKeyPath, key, string.Empty);
                        SetRegistryValue(registryWrapper, baseKeyPath, "proxyServerBypassProxyOnLocal", string.Empty);
                        return;
                    }

                    SetRegistryValue(registryWrapper, baseKeyPath, key, proxyServerConfiguration.Address);
                    // Only a BypassProxyOnLocal of true writes "true"; any other value writes
                    // "false".
                    SetRegistryValue(registryWrapper, baseKeyPath, "proxyServerBypassProxyOnLocal", proxyServerConfiguration.BypassProxyOnLocal == true ? "true" : "false");
                    break;
                }
                case "botVpnIpAddress":
                {
                    BotVpnSettings? botVPNConfiguration;
                    try
                    {
                        botVPNConfiguration = this.Configuration.GetSection("BotVpnSettings").Get<BotVpnSettings>();
                    }
                    catch
                    {
                        return;
                    }

                    if (botVPNConfiguration == null)
                    {
                        return;
                    }

                    // An empty IP address clears the stored value by writing an empty string.
                    if(string.IsNullOrWhiteSpace(botVPNConfiguration.IpAddress))
                    {
                        SetRegistryValue(registryWrapper, baseKeyPath, key, string.Empty);
                        return;
                    }

                    SetRegistryValue(registryWrapper, baseKeyPath, key, botVPNConfiguration.IpAddress);
                    break;
                }

                case "botflowPermissionSetLimit":
                {
                    BotflowPermissionSettings? botflowSettings;
                    try
                    {
                        botflowSettings = this.Configuration.GetSection("BotflowPermissionSettings").Get<BotflowPermissionSettings>();
                    }
                    catch
                    {
                        return;
                    }
                    
                    if (botflowSettings == null)
                    {
                        return;
                    }
                    // Stored as text: a PermissionSetLimit of 25 is written as "25".
                    SetRegistryValue(registryWrapper, baseKeyPath, key, botflowSettings.PermissionSetLimit.ToString());
                    break;
                }

                case "instancePageSize":
                {
                    InstancePageSettings? instancePageSettings;
                    try
                    {
                        instancePageSettings = this.Configuration.GetSection("InstancePageSettings").Get<InstancePageSettings>();
                    }
                    catch
                    {
                        return;
                    }
                    
                    if (instancePageSettings == null)
                    {
                        return;
                    }
                    // A PageSize of 50 is written as the string "50"; unlike the proxy and VPN
                    // cases, these numeric settings have no clearing path.
                    SetRegistryValue(registryWrapper, baseKeyPath, key, instancePageSettings.PageSize.ToString());
                    break;
                }

                // Any key without a case writes nothing.
                default:
                    break;
            }
        }

        /// <summary>
        /// Passes straight through to the wrapper, which makes it the one place every write from
        /// UpdateRegistryConfig goes through.
        /// </summary>
        private void SetRegistryValue(IRegistryWrapper registryWrapper, string baseKeyPath, string key, string value)
        {
            registryWrapper.SetStringValue(baseKeyPath, key, value);
        }
    }
}
