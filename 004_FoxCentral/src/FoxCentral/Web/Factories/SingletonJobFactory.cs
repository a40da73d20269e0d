/*
 * A Quartz job factory that resolves each fired job's type from the dependency-injection
 * container, so jobs receive their dependencies from the container.
 */
using Microsoft.Extensions.DependencyInjection;
using Quartz;
using Quartz.Simpl;
using Quartz.Spi;
using System;

namespace FoxCentral.Web.Factories
{
    public class SingletonJobFactory : IJobFactory
    {
        IServiceProvider serviceProvider;
        public SingletonJobFactory(IServiceProvider serviceProvider)
        {
            this.serviceProvider = serviceProvider;
        }

        public IJob NewJob(TriggerFiredBundle bundle, IScheduler scheduler)
        {
            // GetRequiredService throws if the job type is not registered, and a resolved object
            // that is not an IJob becomes null through the as cast.
            return this.serviceProvider.GetRequiredService(bundle.JobDetail.JobType) as IJob;
        }
   
        public void ReturnJob(IJob job)
        {
           
        }
    }
}
