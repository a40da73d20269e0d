/*
 * Immutable pair of a job type and a cron expression string, both set only in the constructor.
 */
using Quartz;
using Quartz.Impl;
using System;

namespace FoxCentral.Web.Factories
{
  public class JobSchedule
  {
    public JobSchedule(Type jobType, string cronExpression)
    {
      JobType = jobType;
      CronExpression = cronExpression;
    }

    public Type JobType { get; }
    public string CronExpression { get; }
  }
}
