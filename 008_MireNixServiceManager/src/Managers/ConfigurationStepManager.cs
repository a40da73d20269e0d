/*
 * Builds an ordered chain of configuration steps from the restart configuration and runs it. The
 * constructor fills Steps once through BuildSteps; TryProcessSteps then calls Up on each step in
 * order. On a failure it either undoes just that step and moves on, or, for a vital step, calls
 * Down on that step and every step before it in reverse order. The steps receive the service
 * manager, certificate service, file helpers, registry wrapper and verify client factory held
 * here.
 */
using FoxCentral.Infrastructure.Common.Wrappers;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.Services;
using MireNix.ServiceManager.ConfigurationSteps;
using MireNix.ServiceManager.Configuration;
using MireNix.ServiceManager.Helpers;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.Managers
{
    public class ConfigurationStepManager : IConfigurationStepManager
    {
        private readonly ILogger<ConfigurationStepManager> logger;
        private readonly ILoggerFactory loggerFactory;
        private readonly IServiceManager serviceManager;
        private readonly IServiceRestartConfiguration restartConfig;
        private readonly IServiceManagerConfigurationProvider configProvider;
        private readonly IShortcutFileHelper shortcutFileHelper;
        private readonly IXmlFileHelper xmlFileHelper;
        private readonly IHttpsCertificateService certificateService;
        private readonly IRegistryWrapper registryWrapper;
        private readonly IVerifyServiceClientFactory verifyServiceClient;

        /// <summary>
        /// Filled by BuildSteps from the constructor; the node links give TryProcessSteps its
        /// forward walk and RollbackSteps its backward walk.
        /// </summary>
        public LinkedList<IConfigurationStep> Steps { get; private set; } = new LinkedList<IConfigurationStep>();

        public ConfigurationStepManager(ILoggerFactory loggerFactory,
            IServiceManager serviceManager,
            IServiceRestartConfiguration restartConfig,
            IServiceManagerConfigurationProvider configProvider,
            IShortcutFileHelper shortcutFileHelper,
            IXmlFileHelper xmlFileHelper,
            IHttpsCertificateService certificateService,
            IRegistryWrapper registryWrapper,
            IVerifyServiceClientFactory verifyServiceClient)
        {
            this.logger = loggerFactory.CreateLogger<ConfigurationStepManager>();
            this.loggerFactory = loggerFactory;
            this.serviceManager = serviceManager;
            this.restartConfig = restartConfig;
            this.configProvider = configProvider;
            this.shortcutFileHelper = shortcutFileHelper;
            this.xmlFileHelper = xmlFileHelper;
            this.certificateService = certificateService;
            this.registryWrapper = registryWrapper;
            // Only the verify client factory is null-checked; the other dependencies are stored as
            // given.
            this.verifyServiceClient = verifyServiceClient ?? throw new ArgumentNullException(nameof(verifyServiceClient));
            // BuildSteps runs last so that every field it passes into step constructors is already
            // set.
            this.BuildSteps();
        }

        public void TryProcessSteps()
        {
            var currentStep = this.Steps.First;
            LinkedListNode<IConfigurationStep>? currentFailStep = null;
            // The loop advances only on success or on a non-vital failure; a vital failure records
            // its node and breaks out.
            while (currentStep != null)
            {
                try
                {
                    logger.LogDebug($"Processing configuration step {currentStep.Value.GetType()}...");

                    currentStep.Value.Up();

                    logger.LogDebug($"Configuration step {currentStep.Value.GetType()} completed successfully.");

                    currentStep = currentStep.Next;
                }
                catch(Exception ex)
                {
                    logger.LogError(ex, $"Processing the configuration steps failed at {currentStep.Value.GetType()}."
                        + $" Attempting to repair process."
                    );

                    // A failed vital step stops the run; that step and all earlier ones are undone
                    // after the loop.
                    if (currentStep.Value.Vital)
                    {
                        currentFailStep = currentStep;
                        break;
                    }

                    // A non-vital failure undoes only its own step and the run continues; an
                    // exception thrown by Down here is not caught and leaves TryProcessSteps.
                    currentStep.Value.Down();
                    currentStep = currentStep.Next;
                    continue;
                }
            }

            if (currentFailStep != null)
            {
                RollbackSteps(currentFailStep);
            }
        }

        private void RollbackSteps(LinkedListNode<IConfigurationStep>? currentFailStep)
        {
            // Walks Previous from the failed node to the head, so for steps A, B, C with C
            // failing, Down runs on C, then B, then A. An exception from Down ends the walk and
            // propagates to the caller.
            while (currentFailStep != null)
            {
                logger.LogDebug($"Rolling back configuration step {currentFailStep.Value.GetType()}...");

                currentFailStep.Value.Down();

                logger.LogDebug($"Finished rolling back configuration step {currentFailStep.Value.GetType()}...");

                currentFailStep = currentFailStep.Previous;
            }
        }

        private void BuildSteps()
        {
            // With both options configured the run order is StopService, UnbindOldCertificate,
            // UpdateShortcuts, BindNewCertificate, UpdateRegistryConfig, UpdateXmlConfiguration,
            // RemoveTrialCertificate, StartService, VerifyService, so the HTTPS steps run while
            // the service is stopped.
            if (this.restartConfig.ServiceManagerSteps.Contains(ServiceManagerStep.RestartService))
            {
                this.Steps.AddFirst(new StopServiceStep(this.loggerFactory, this.serviceManager));
                this.Steps.AddLast(new StartServiceStep(this.loggerFactory, this.serviceManager));
            }
            if (this.restartConfig.ServiceManagerSteps.Contains(ServiceManagerStep.UpdateHttpsHosting))
            {
                // The unbind step goes after the stop step when one exists, otherwise at the head;
                // it becomes the anchor for the inserts below.
                var nextNode = this.Steps.First == null
                    ? this.Steps.AddFirst(new UnbindOldCertificateStep(this.certificateService,
                        restartConfig,
                        this.xmlFileHelper,
                        loggerFactory))
                    : this.Steps.AddAfter(this.Steps.First, new UnbindOldCertificateStep(this.certificateService,
                        restartConfig,
                        this.xmlFileHelper,
                        loggerFactory));
                // Each AddAfter(nextNode, ...) puts its step directly after the unbind step, ahead
                // of the ones inserted before it, so the run order is the reverse of the code
                // order: shortcuts, bind, registry, XML, then trial certificate removal.
                this.Steps.AddAfter(nextNode, new RemoveTrialCertificateStep(this.loggerFactory,
                    this.certificateService,
                    this.restartConfig));
                this.Steps.AddAfter(nextNode, new UpdateXmlConfigurationStep(this.restartConfig,
                    this.configProvider,
                    this.loggerFactory,
                    this.xmlFileHelper));
                this.Steps.AddAfter(nextNode, new UpdateRegistryConfigStep(this.restartConfig,
                    this.configProvider,
                    this.loggerFactory,
                    this.registryWrapper));
                this.Steps.AddAfter(nextNode, new BindNewCertificateStep(this.certificateService,
                    this.restartConfig,
                    this.loggerFactory));
                this.Steps.AddAfter(nextNode, new UpdateShortcutsStep(this.restartConfig,
                    this.configProvider,
                    this.loggerFactory,
                    this.shortcutFileHelper));
                // Verification is appended after the current last node, which is StartService when
                // the service is being restarted.
                this.Steps.AddAfter(this.Steps.Last, new VerifyServiceStep(this.restartConfig,
                    this.verifyServiceClient,
                    this.loggerFactory));
            }
        }
    }
}
