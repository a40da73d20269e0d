/*
 * Prepares a stored schedule for display. It asks the schedule helper for a configuration status,
 * turns that status into a user-facing error message, and converts the stored start and end times
 * into the schedule's own time zone.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers;

/// <summary>
/// Maps a Schedule instance to a ScheduleDto instance.
/// </summary>
public class ScheduleToScheduleDtoMapper : IMapper<Schedule, ScheduleDto>
{
    private readonly IScheduleHelper scheduleHelper;

    public ScheduleToScheduleDtoMapper(IScheduleHelper scheduleHelper)
    {
        this.scheduleHelper = scheduleHelper ?? throw new ArgumentNullException(nameof(scheduleHelper));
    }

    public ScheduleDto Map(Schedule inputDto)
    {
        // Validation runs before conversion, so the status reflects the stored schedule;
        // IsConfigured is true only for ConfigureScheduleStatus.Configured.
        ConfigureScheduleStatus configuredStatus = scheduleHelper.ValidateSchedule(inputDto);
        var validationErrorMessage = GetValidationErrorMessage(configuredStatus);
        // The stored times' clock value is treated as UTC, because DateTimeOffset.DateTime has an
        // unspecified kind; a stored 14:00 with a zone two hours ahead of UTC shows 16:00. An
        // unknown TimeZoneId makes FindSystemTimeZoneById throw. DaysOfWeek falls back to the
        // weekday name of the stored start, such as Monday.
        ScheduleDto schedule = new ScheduleDto()
        {
            EndDate = inputDto.EndDate is not null
                ? (DateTimeOffset?)TimeZoneInfo.ConvertTimeFromUtc(inputDto.EndDate.Value.DateTime, TimeZoneInfo.FindSystemTimeZoneById(inputDto.TimeZoneId))
                : null,
            ExactRuns = inputDto.ExactRuns,
            Interval = inputDto.Interval,
            IntervalType = inputDto.IntervalType,
            IsRecurring = inputDto.IsRecurring,
            Id = inputDto.Id,
            StartDate = TimeZoneInfo.ConvertTimeFromUtc(inputDto.StartDate.DateTime, TimeZoneInfo.FindSystemTimeZoneById(inputDto.TimeZoneId)),
            UntilType = inputDto.UntilType,
            DaysOfWeek = inputDto.DaysOfWeek ?? inputDto.StartDate.DayOfWeek.ToString(),
            IsConfigured = configuredStatus == ConfigureScheduleStatus.Configured,
            TimeZoneId = inputDto.TimeZoneId,
            ValidationErrorMessage = validationErrorMessage,
            ConfiguredStatus = configuredStatus
        };
        return schedule;
    }

    private static string GetValidationErrorMessage(ConfigureScheduleStatus configuredStatus)
    {
        switch (configuredStatus)
        {
            case ConfigureScheduleStatus.InvalidStartDate:
                return "Scheduled start must occur in the future. Update start date, start time or time zone.";
            case ConfigureScheduleStatus.InvalidEndDate:
                return "End date cannot be before the start date.";
            // Every other status, including Configured, has no message.
            default:
                return string.Empty;
        }
    }
}
