/*
 * Computes a schedule's next run after a given time, builds or updates Schedule entities from a
 * view model or DTO, and validates a schedule into a ConfigureScheduleStatus.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Helpers;

public interface IScheduleHelper
{
    DateTimeOffset? GetNextExecution(ISchedulable schedule, DateTimeOffset timeFrom);
    Schedule CreateSchedule(ScheduleViewModel scheduleViewModel);
    Schedule UpdateSchedule(Schedule schedule, ScheduleViewModel scheduleViewModel);
    Schedule UpdateSchedule(Schedule schedule, ScheduleDto scheduleDto);
    Schedule CreateSchedule(ScheduleDto scheduleDto, int jobId);
    ConfigureScheduleStatus ValidateSchedule(ISchedulable schedule);
}
