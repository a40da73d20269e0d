/*
 * Works out when a schedule should next run, and builds or updates Schedule entities from view
 * models and DTOs. The two GetNextExecution overloads convert the schedule's stored start,
 * last-run and end times into the schedule's own time zone, return the start time if it has not
 * passed, return null if the end has passed or the schedule does not repeat, and otherwise step
 * forward from the last run or count whole intervals from the start. Both return UTC values. Both
 * may rewrite a non-UTC EndDate on the schedule passed in and save it through the shared database
 * context. The Create and Update methods call EnsureValidEndDate, which for fixed-run schedules
 * works out EndDate from StartDate, Interval and ExactRuns. Most failures are logged and turned
 * into null or the input value rather than thrown.
 */
using System;
using System.Linq;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using Microsoft.Extensions.Logging;


namespace FoxCentral.Web.Helpers
{
    /// <summary>
    /// Stateless apart from the injected context and logger, so its results depend only on the
    /// arguments, the system time-zone database and the Schedules table.
    /// </summary>
    public class ScheduleHelper : IScheduleHelper
    {
        /// <summary>
        /// Used only by UpdateEndDateTimeSpan, which writes corrected end dates back to the
        /// Schedules table.
        /// </summary>
        private readonly FoxCentralContext dbContext;
        private readonly ILogger<ScheduleHelper> logger;

        /// <summary>
        /// Both dependencies are required; a null for either throws ArgumentNullException before
        /// any field is set.
        /// </summary>
        public ScheduleHelper(FoxCentralContext dbContext, ILoggerFactory loggerFactory)
        {
            dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));

            this.dbContext = dbContext;
            logger = loggerFactory.CreateLogger<ScheduleHelper>();
        }

        /// <summary>
        /// The timeFrom argument is the moment to search from. Results are the schedule's start
        /// time if timeFrom is at or before it, null if the schedule has ended or does not repeat,
        /// and otherwise the first occurrence found by the steps below. Every non-null result is
        /// converted to UTC, and any exception is logged and becomes null.
        /// </summary>
        public DateTimeOffset? GetNextExecution(ISchedulable schedule, DateTimeOffset timeFrom)
        {
            try
            {
                var timeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(schedule.TimeZoneId);
                var currentTime = TimeZoneInfo.ConvertTime(timeFrom, timeZoneInfo);
                // The offset in force at timeFrom is captured so that start, last-run and end
                // times can all be pinned to it. Wall-clock arithmetic then stays aligned across a
                // daylight-saving change between the start date and now.
                var currentOffset = currentTime.Offset;
                var startTime = ConvertToCurrentTimeZone(schedule.StartDate, timeZoneInfo, currentOffset);
                var lastExecutionTime = schedule.LastExecutionDate != null
                    ? ConvertToCurrentTimeZone((DateTimeOffset)schedule.LastExecutionDate, timeZoneInfo, currentOffset)
                    : default(DateTimeOffset?);
                // An end date whose offset is not zero is treated as a local wall-clock time in
                // the schedule's zone and replaced on the schedule object with its UTC equivalent.
                if (schedule.EndDate != null && ((DateTimeOffset)schedule.EndDate).Offset != TimeSpan.Zero)
                {
                    //Correct EndDate Because of no UTC Offset in legacy data
                    schedule.EndDate = CorrectEndDateTimeZone((DateTimeOffset)schedule.EndDate, timeZoneInfo, schedule.Id);
                    // This saves the corrected value through the shared context, so computing a
                    // next execution can write to the database.
                    UpdateEndDateTimeSpan(schedule.Id, (DateTimeOffset)schedule.EndDate);
                }
                // With no end date, endTime is null. The lifted comparisons against it below
                // (currentTime > endTime, lastRun > endTime) are then false, so no end limit
                // applies.
                var endTime = schedule.EndDate != null ? ConvertToCurrentTimeZone((DateTimeOffset)schedule.EndDate, timeZoneInfo, currentOffset) : default(DateTimeOffset?);

                // A start still in the future is returned as is, even for a schedule that does not
                // repeat.
                if (currentTime <= startTime)
                {
                    return TimeZoneInfo.ConvertTime(startTime, TimeZoneInfo.Utc);
                }

                if (currentTime > endTime || !schedule.IsRecurring)
                {
                    return null;
                }

                if (lastExecutionTime != null)
                {
                    // Starting from the last run, the loop adds one interval per pass until the
                    // value reaches or passes currentTime. Example: last run 10:00, Hours,
                    // Interval 2, now 13:30 gives 12:00 and then 14:00, so 14:00 is returned. A
                    // last run already at or after currentTime is returned unchanged.
                    var lastRun = ((DateTimeOffset)lastExecutionTime);
                    while (lastRun < currentTime)
                    {
                        switch (schedule.IntervalType)
                        {
                            case RecurrenceInterval.Minutes:
                                lastRun = lastRun.AddMinutes(schedule.Interval);
                                break;
                            case RecurrenceInterval.Hours:
                                lastRun = lastRun.AddHours(schedule.Interval);
                                break;
                            case RecurrenceInterval.Days:
                                lastRun = lastRun.AddDays(schedule.Interval);
                                break;
                            case RecurrenceInterval.Weeks:
                                {
                                    //added Option Days Of Week
                                    schedule.DaysOfWeek ??= currentTime.DayOfWeek.ToString();
                                    var daysOfWeek = schedule.DaysOfWeek.Split(',');
                                    var weekDays = daysOfWeek.Select(d => (int)Enum.Parse(typeof(DayOfWeek), d)).ToArray();
                                    if (daysOfWeek.Count() > 1)
                                    {
                                        //in this case, the first day of the week  in daysOfTheWeek (list) is no longer relevant.
                                        if (weekDays[0] != (int)schedule.StartDate.DayOfWeek)
                                        {
                                            daysOfWeek = ReorderDaysOfWeek(schedule.StartDate, daysOfWeek);
                                            weekDays = daysOfWeek.Select(d => (int)Enum.Parse(typeof(DayOfWeek), d)).ToArray();
                                        }
                                    }
                                    else
                                    {
                                        // With a single listed day, every step is a whole block of
                                        // 7 × Interval days.
                                        lastRun = lastRun.AddDays(7 * schedule.Interval);
                                        break;
                                    }
                                    // The search moves at least one day forward, to the next
                                    // listed weekday.
                                    var nextExecution = lastRun;
                                    nextExecution = nextExecution.AddDays(1);
                                    while (!weekDays.Contains((int)nextExecution.DayOfWeek))
                                    {
                                        nextExecution = nextExecution.AddDays(1);
                                    }
                                    // Landing on weekDays[0] means a new block begins, so Interval
                                    // - 1 whole weeks are skipped. Example: Monday,Wednesday,
                                    // Interval 2, last run Wednesday: the next Monday is five days
                                    // later, and seven more days make it the Monday two weeks
                                    // after the previous one.
                                    if (nextExecution.DayOfWeek == (DayOfWeek)weekDays[0])
                                    {
                                        lastRun = nextExecution.AddDays(7 * (schedule.Interval - 1));
                                    }
                                    else
                                    {
                                        lastRun = nextExecution;
                                    }

                                    break;
                                }
                            case RecurrenceInterval.Months:
                                lastRun = lastRun.AddMonths(schedule.Interval);
                                break;
                            default:
                                logger.LogError("GetNextExecution, Unsupported Interval Type!");
                                break;

                        }
                    }
                    // The catch-up result can overshoot the end date, so it is checked again here.
                    if (lastRun > endTime)
                    {
                        return null;
                    }
                    return TimeZoneInfo.ConvertTime(lastRun, TimeZoneInfo.Utc);
                }

                // With no run yet, a weekly schedule runs on the first listed weekday from today.
                // If today's time of day is already past the start's time of day, the search
                // begins tomorrow. Interval plays no part in choosing this first run.
                if (schedule.IntervalType == RecurrenceInterval.Weeks)
                {
                    //added Option Days Of Week
                    schedule.DaysOfWeek ??= currentTime.DayOfWeek.ToString();
                    var daysOfWeek = schedule.DaysOfWeek.Split(',');
                    var weekDays = daysOfWeek.Select(d => (int)Enum.Parse(typeof(DayOfWeek), d)).ToArray();
                    var nextExecution = currentTime;
                    if (nextExecution.TimeOfDay > startTime.TimeOfDay)
                    {
                        nextExecution = nextExecution.AddDays(1);
                    }
                    // Example: start time 08:00, now Tuesday 09:15, days Tuesday,Thursday.
                    // Tuesday's slot has passed, so the search begins Wednesday and stops at
                    // Thursday.
                    while (!weekDays.Contains((int)nextExecution.DayOfWeek))
                    {
                        nextExecution = nextExecution.AddDays(1);
                    }
                    // The chosen date takes the start's hour, minute and second (milliseconds
                    // drop) and the current offset.
                    nextExecution = new DateTimeOffset(nextExecution.Year, nextExecution.Month, nextExecution.Day, startTime.Hour, startTime.Minute, startTime.Second, currentTime.Offset);
                    if (nextExecution > endTime)
                    {
                        return null;
                    }
                    return TimeZoneInfo.ConvertTime(nextExecution, TimeZoneInfo.Utc);
                }
                else
                {
                    // For other interval types, the code counts whole units since the start and
                    // rounds down to a multiple of Interval. Example: Days, Interval 3, start Jan
                    // 1 09:00, now Jan 8 10:00: 7 units, 7 / 3 = 2, boundary Jan 7 09:00; that is
                    // not now, so the result is unit 9, Jan 10 09:00. An Interval of zero throws
                    // on the division, and the catch returns null.
                    var currentIntervals = GetTimeUnitsSinceStart(startTime, schedule.IntervalType, currentTime);
                    var currentInterval = currentIntervals / schedule.Interval;
                    var newTime = OffsetStartDateByTimeOfIntervalType(startTime, schedule.IntervalType, currentInterval * schedule.Interval);
                    // A current time exactly on a boundary is itself a run time and is returned
                    // instead of the next one.
                    if (currentTime == newTime)
                    {
                        return TimeZoneInfo.ConvertTime(newTime, TimeZoneInfo.Utc);
                    }
                    var nextInterval = (currentInterval + 1) * schedule.Interval;
                    return TimeZoneInfo.ConvertTime(OffsetStartDateByTimeOfIntervalType(startTime, schedule.IntervalType, nextInterval), TimeZoneInfo.Utc);
                }
            }
            catch (Exception e)
            {
                logger.LogError("GetNextExecution, Error -> " + e.Message);
                return null;
            }

        }

        /// <summary>
        /// This overload has the same opening checks, but it converts times with ConvertTime
        /// directly, without pinning them to one offset. When a last execution exists, it returns
        /// exactly one interval after it, whatever timeFrom is, and does not compare the result
        /// with the end date.
        /// </summary>
        public DateTimeOffset? GetNextExecution(ISchedulable schedule, DateTimeOffset timeFrom, DateTimeOffset? lastExecutionDate)
        {
            try
            {
                var timeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(schedule.TimeZoneId);
                // Each converted value keeps the offset its own instant has in the zone, so adding
                // units to startTime keeps the start's offset.
                var startTime = TimeZoneInfo.ConvertTime(schedule.StartDate, timeZoneInfo);
                var lastExecutionTime = schedule.LastExecutionDate != null
                    ? TimeZoneInfo.ConvertTime((DateTimeOffset)schedule.LastExecutionDate, timeZoneInfo)
                    : default(DateTimeOffset?);
                if (schedule.EndDate != null && ((DateTimeOffset)schedule.EndDate).Offset != TimeSpan.Zero)
                {
                    //Correct EndDate Because of no UTC Offset in legacy data
                    schedule.EndDate = CorrectEndDateTimeZone((DateTimeOffset)schedule.EndDate, timeZoneInfo, schedule.Id);
                    UpdateEndDateTimeSpan(schedule.Id, (DateTimeOffset)schedule.EndDate);
                }
                var endTime = schedule.EndDate != null ? TimeZoneInfo.ConvertTime((DateTimeOffset)schedule.EndDate, timeZoneInfo) : default(DateTimeOffset?);
                var currentTime = TimeZoneInfo.ConvertTime(timeFrom, timeZoneInfo);

                if (currentTime <= startTime)
                {
                    return TimeZoneInfo.ConvertTime(startTime, TimeZoneInfo.Utc);
                }

                if (currentTime > endTime || !schedule.IsRecurring)
                {
                    return null;
                }

                if (lastExecutionTime != null)
                {
                    switch (schedule.IntervalType)
                    {
                        case RecurrenceInterval.Minutes:
                            return TimeZoneInfo.ConvertTime(((DateTimeOffset)lastExecutionTime).AddMinutes(schedule.Interval),
                                TimeZoneInfo.Utc);
                        case RecurrenceInterval.Hours:
                            return TimeZoneInfo.ConvertTime(((DateTimeOffset)lastExecutionTime).AddHours(schedule.Interval),
                                TimeZoneInfo.Utc);
                        case RecurrenceInterval.Days:
                            return TimeZoneInfo.ConvertTime(((DateTimeOffset)lastExecutionTime).AddDays(schedule.Interval),
                                TimeZoneInfo.Utc);
                        case RecurrenceInterval.Weeks:
                            {
                                //added Option Days Of Week
                                schedule.DaysOfWeek ??= startTime.DayOfWeek.ToString();
                                var daysOfWeek = schedule.DaysOfWeek.Split(',');
                                var weekDays = daysOfWeek.Select(d => (int)Enum.Parse(typeof(DayOfWeek), d)).ToArray();
                                if (daysOfWeek.Count() > 1)
                                {
                                    //in this case, the first day of the week  in daysOfTheWeek (list) is no longer relevant.
                                    if (weekDays[0] != (int)schedule.StartDate.DayOfWeek)
                                    {
                                        daysOfWeek = ReorderDaysOfWeek(schedule.StartDate, daysOfWeek);
                                        weekDays = daysOfWeek.Select(d => (int)Enum.Parse(typeof(DayOfWeek), d)).ToArray();
                                    }
                                }
                                else
                                {
                                    return TimeZoneInfo.ConvertTime(((DateTimeOffset)lastExecutionTime).AddDays(7 * schedule.Interval),
                                    TimeZoneInfo.Utc);
                                }
                                var nextExecution = ((DateTimeOffset)lastExecutionTime);
                                nextExecution = nextExecution.AddDays(1);
                                while (!weekDays.Contains((int)nextExecution.DayOfWeek))
                                {
                                    nextExecution = nextExecution.AddDays(1);
                                }
                                // Reaching the first day of the rotated list starts a new block,
                                // so Interval - 1 weeks are skipped. Any other listed day follows
                                // directly.
                                if (nextExecution.DayOfWeek == (DayOfWeek)weekDays[0])
                                {
                                    return TimeZoneInfo.ConvertTime(nextExecution.AddDays(7 * (schedule.Interval - 1)), TimeZoneInfo.Utc);
                                }
                                else
                                {
                                    return TimeZoneInfo.ConvertTime(nextExecution, TimeZoneInfo.Utc);
                                }
                            }
                        case RecurrenceInterval.Months:
                            return TimeZoneInfo.ConvertTime(((DateTimeOffset)lastExecutionTime).AddMonths(schedule.Interval),
                                TimeZoneInfo.Utc);
                        default:
                            // This throw is caught below, so an unknown interval type yields null.
                            throw new Exception("Unsupported recurrence interval type encountered");
                    }
                }

                // Same first-run weekly search as the other overload: today or tomorrow depending
                // on the time of day, then forward to a listed weekday at the start's clock time.
                if (schedule.IntervalType == RecurrenceInterval.Weeks)
                {
                    //added Option Days Of Week
                    schedule.DaysOfWeek ??= startTime.DayOfWeek.ToString();
                    var daysOfWeek = schedule.DaysOfWeek.Split(',');
                    var weekDays = daysOfWeek.Select(d => (int)Enum.Parse(typeof(DayOfWeek), d)).ToArray();
                    var nextExecution = currentTime;
                    if (nextExecution.TimeOfDay > startTime.TimeOfDay)
                    {
                        nextExecution = nextExecution.AddDays(1);
                    }
                    while (!weekDays.Contains((int)nextExecution.DayOfWeek))
                    {
                        nextExecution = nextExecution.AddDays(1);
                    }
                    nextExecution = new DateTimeOffset(nextExecution.Year, nextExecution.Month, nextExecution.Day, startTime.Hour, startTime.Minute, startTime.Second, currentTime.Offset);
                    if (nextExecution > endTime)
                    {
                        return null;
                    }
                    return TimeZoneInfo.ConvertTime(nextExecution, TimeZoneInfo.Utc);
                }
                else
                {
                    // Same whole-interval arithmetic as the other overload: round down to a
                    // multiple of Interval, return that boundary if current time is exactly on it,
                    // otherwise the next boundary.
                    var currentIntervals = GetTimeUnitsSinceStart(startTime, schedule.IntervalType, currentTime);
                    var currentInterval = currentIntervals / schedule.Interval;
                    var newTime = OffsetStartDateByTimeOfIntervalType(startTime, schedule.IntervalType, currentInterval * schedule.Interval);
                    if (currentTime == newTime)
                    {
                        return TimeZoneInfo.ConvertTime(newTime, TimeZoneInfo.Utc);
                    }
                    var nextInterval = (currentInterval + 1) * schedule.Interval;
                    return TimeZoneInfo.ConvertTime(OffsetStartDateByTimeOfIntervalType(startTime, schedule.IntervalType, nextInterval), TimeZoneInfo.Utc);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("GetNextExecution, Error -> " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Converts date into the zone, then keeps its wall-clock time while relabelling it with
        /// currentOffset when the two offsets differ. Example: 09:00+01:00 with currentOffset
        /// +02:00 becomes 09:00+02:00, one hour earlier as an instant, so the schedule keeps its
        /// local clock time after a daylight-saving change.
        /// </summary>
        public DateTimeOffset ConvertToCurrentTimeZone(DateTimeOffset date, TimeZoneInfo timeZoneInfo, TimeSpan currentOffset)
        {
            var convertedDate = TimeZoneInfo.ConvertTime(date, timeZoneInfo);
            if (convertedDate.Offset == currentOffset)
            {
                return convertedDate;
            }
            return new DateTimeOffset(convertedDate.DateTime, currentOffset);
        }

        /// <summary>
        /// The list is rotated so that it begins at the start weekday. When the start weekday is
        /// not in the list, the list keeps its original order.
        /// </summary>
        public string[] ReorderDaysOfWeek(DateTimeOffset startDate, string[] daysOfTheWeek)
        {
            try
            {
                // Example: start on a Wednesday with Monday,Wednesday,Friday gives index 1 and the
                // result Wednesday,Friday,Monday. A name that fails to parse is logged, and the
                // input array is returned unchanged.
                var idxToStart = Array.FindIndex(daysOfTheWeek, d => (DayOfWeek)Enum.Parse(typeof(DayOfWeek), d) == startDate.DayOfWeek);
                if (idxToStart < 0) idxToStart = 0;
                var daysOfWeek = daysOfTheWeek.Skip(idxToStart).Concat(daysOfTheWeek.Take(idxToStart)).ToArray();
                return daysOfWeek;
            }
            catch (Exception ex)
            {
                logger.LogError("ReorderDaysOfWeek, Error -> " + ex.Message);
                return daysOfTheWeek;
            }
        }

        /// <summary>
        /// Drops the stored offset and reads the wall-clock part as a time in the given zone, using
        /// that zone's offset for that clock time, then converts to UTC. Example: 18:00+05:00 in a
        /// zone at +02:00 becomes 18:00+02:00, which is 16:00 UTC. On failure the original value is
        /// logged and returned.
        /// </summary>
        public DateTimeOffset? CorrectEndDateTimeZone(DateTimeOffset endDate, TimeZoneInfo timeZoneInfo, int scheduleId)
        {
            try
            {
                var offset = timeZoneInfo.GetUtcOffset(endDate.DateTime);
                endDate = new DateTimeOffset(endDate.DateTime, offset);
                endDate = TimeZoneInfo.ConvertTime(endDate, TimeZoneInfo.Utc);
                return endDate;
            }
            catch (Exception ex)
            {
                logger.LogError("CorrectEndDateTimeZone, Error -> " + ex.Message);
                return endDate;
            }
        }

        /// <summary>
        /// Loads the schedule row by Id, sets its EndDate and calls SaveChanges, which also saves
        /// any other pending changes tracked by the same context. A missing row or a failed save is
        /// logged, not thrown.
        /// </summary>
        public void UpdateEndDateTimeSpan(int scheduleID, DateTimeOffset endDate)
        {
            try
            {
                // Existence is checked first, so a missing Id leads to the logged error below
                // instead of a later null dereference.
                var schedule = dbContext.Schedules.Any(schedule => schedule.Id == scheduleID) ? dbContext.Schedules.Find(scheduleID) : null;
                if (schedule == null)
                {
                    logger.LogError("UpdateEndDateTimeSpan, Error -> Can not find the Schedule in the Database.");
                    return;
                }
                schedule.EndDate = endDate;
                dbContext.SaveChanges();
            }
            catch (Exception ex)
            {
                logger.LogError("UpdateEndDateTimeSpan, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Always replaces the time zone with the server's local zone. Start and end dates are
        /// copied as given, with no conversion to UTC, and the entity is returned without being
        /// saved.
        /// </summary>
        public Schedule CreateSchedule(ScheduleViewModel scheduleViewModel)
        {
            scheduleViewModel.TimeZoneId = TimeZoneInfo.Local.Id;

            // Called before copying so that the end date and run count on the view model are
            // already normalised for the until type.
            EnsureValidEndDate(scheduleViewModel);

            return new Schedule
            {
                EndDate = scheduleViewModel.EndDate,
                ExactRuns = scheduleViewModel.ExactRuns,
                Interval = scheduleViewModel.Interval,
                IntervalType = scheduleViewModel.IntervalType,
                IsRecurring = scheduleViewModel.IsRecurring,
                JobId = scheduleViewModel.JobId,
                StartDate = scheduleViewModel.StartDate,
                UntilType = scheduleViewModel.UntilType,
                DaysOfWeek = scheduleViewModel.DaysOfWeek,
                TimeZoneId = scheduleViewModel.TimeZoneId
            };
        }

        /// <summary>
        /// Converts the DTO's wall-clock start and end times from the DTO's time zone to UTC,
        /// ignoring any offset the DTO carried. It fills in a fixed-run end date and returns a new,
        /// unsaved entity with no last execution.
        /// </summary>
        public Schedule CreateSchedule(ScheduleDto scheduleDto, int jobId)
        {
            scheduleDto = scheduleDto ?? throw new ArgumentNullException(nameof(scheduleDto));

            if (jobId <= 0)
            {
                // Only positive job ids are accepted; the exception message is the parameter name.
                throw new InvalidOperationException(nameof(jobId));
            }

            // Validating the zone here means the FindSystemTimeZoneById calls below can find it.
            EnsureValidTimeZone(scheduleDto.TimeZoneId);

            if (scheduleDto.EndDate != null)
            {
                // The DateTime part has no kind, so ConvertTimeToUtc reads it as a time in the
                // named zone. Example: 10:00 in a zone at +02:00 becomes 08:00+00:00. A clock time
                // skipped by a daylight-saving change throws ArgumentException, which is not
                // caught.
                scheduleDto.EndDate = (DateTimeOffset)TimeZoneInfo.ConvertTimeToUtc(scheduleDto.EndDate.Value.DateTime, TimeZoneInfo.FindSystemTimeZoneById(scheduleDto.TimeZoneId));
            }

            // This runs while StartDate still carries the DTO's own offset. A derived fixed-run
            // end date then keeps that offset and, if it is non-zero, is corrected to UTC inside
            // EnsureValidEndDate.
            EnsureValidEndDate(scheduleDto);

            scheduleDto.StartDate = (DateTimeOffset)TimeZoneInfo.ConvertTimeToUtc(scheduleDto.StartDate.DateTime, TimeZoneInfo.FindSystemTimeZoneById(scheduleDto.TimeZoneId));

            return new Schedule
            {
                EndDate = scheduleDto.EndDate,
                ExactRuns = scheduleDto.ExactRuns,
                Interval = scheduleDto.Interval,
                IntervalType = scheduleDto.IntervalType,
                IsRecurring = scheduleDto.IsRecurring,
                JobId = jobId,
                StartDate = scheduleDto.StartDate,
                UntilType = scheduleDto.UntilType,
                DaysOfWeek = scheduleDto.DaysOfWeek,
                IsConfigured = scheduleDto.IsConfigured,
                TimeZoneId = scheduleDto.TimeZoneId,
                LastExecutionDate = null
            };
        }

        /// <summary>
        /// Changes the tracked entity in place and returns it. The time zone defaults to the
        /// server's local zone only when missing. Dates are not converted and IsConfigured is left
        /// as it was.
        /// </summary>
        public Schedule UpdateSchedule(Schedule schedule, ScheduleViewModel scheduleViewModel)
        {
            if (scheduleViewModel.TimeZoneId == null)
            {
                scheduleViewModel.TimeZoneId = TimeZoneInfo.Local.Id;
            }
            EnsureValidEndDate(scheduleViewModel);
            schedule.EndDate = scheduleViewModel.EndDate;
            schedule.ExactRuns = scheduleViewModel.ExactRuns;
            schedule.Interval = scheduleViewModel.Interval;
            schedule.IntervalType = scheduleViewModel.IntervalType;
            schedule.IsRecurring = scheduleViewModel.IsRecurring;
            schedule.JobId = scheduleViewModel.JobId;
            schedule.StartDate = scheduleViewModel.StartDate;
            schedule.UntilType = scheduleViewModel.UntilType;
            schedule.DaysOfWeek = scheduleViewModel.DaysOfWeek;
            schedule.TimeZoneId = scheduleViewModel.TimeZoneId;

            return schedule;
        }

        /// <summary>
        /// The DTO path validates the zone and converts end and start times to UTC the same way
        /// CreateSchedule does. It recomputes IsConfigured and copies everything except JobId and
        /// LastExecutionDate onto the existing entity.
        /// </summary>
        public Schedule UpdateSchedule(Schedule schedule, ScheduleDto scheduleDto)
        {
            schedule = schedule ?? throw new ArgumentNullException(nameof(schedule));
            scheduleDto = scheduleDto ?? throw new ArgumentNullException(nameof(scheduleDto));

            EnsureValidTimeZone(scheduleDto.TimeZoneId);

            if (scheduleDto.EndDate != null)
            {
                scheduleDto.EndDate = (DateTimeOffset)TimeZoneInfo.ConvertTimeToUtc(scheduleDto.EndDate.Value.DateTime, TimeZoneInfo.FindSystemTimeZoneById(scheduleDto.TimeZoneId));
            }

            // For weekly schedules the start is moved forward to a listed weekday first, so that a
            // fixed-run end date is counted from a real run day.
            if (scheduleDto.IntervalType == RecurrenceInterval.Weeks)
            {
                EnsureValidStartDate(scheduleDto);
            }

            EnsureValidEndDate(scheduleDto);

            scheduleDto.StartDate = (DateTimeOffset)TimeZoneInfo.ConvertTimeToUtc(scheduleDto.StartDate.DateTime, TimeZoneInfo.FindSystemTimeZoneById(scheduleDto.TimeZoneId));
            // ValidateSchedule runs after the start is in UTC, so its comparison with UtcNow uses
            // the final value. An IsConfigured already true on the DTO makes it return Configured
            // without checking anything else.
            scheduleDto.IsConfigured = ValidateSchedule(scheduleDto) == ConfigureScheduleStatus.Configured;

            schedule.EndDate = scheduleDto.EndDate;
            schedule.ExactRuns = scheduleDto.ExactRuns;
            schedule.Interval = scheduleDto.Interval;
            schedule.IntervalType = scheduleDto.IntervalType;
            schedule.IsRecurring = scheduleDto.IsRecurring;
            schedule.StartDate = scheduleDto.StartDate;
            schedule.UntilType = scheduleDto.UntilType;
            schedule.DaysOfWeek = scheduleDto.DaysOfWeek;
            schedule.IsConfigured = scheduleDto.IsConfigured;
            schedule.TimeZoneId = scheduleDto.TimeZoneId;

            return schedule;
        }


        /// <summary>
        /// Throws ArgumentNullException for a null id and InvalidOperationException for an id that
        /// is not among the system's time zones.
        /// </summary>
        private void EnsureValidTimeZone(string timeZoneId)
        {
            if (timeZoneId == null)
            {
                throw new ArgumentNullException(nameof(timeZoneId));
            }

            if (!TimeZoneInfo.GetSystemTimeZones().Any(tz => tz.Id == timeZoneId))
            {
                throw new InvalidOperationException("Time zone identifier is invalid");
            }
        }
        /// <summary>
        /// Adds amount units of the interval type to startDate, with weeks counted as 7 days.
        /// AddMonths clamps to the last day of a shorter month, so Jan 31 plus one month gives the
        /// end of February.
        /// </summary>
        private DateTimeOffset OffsetStartDateByTimeOfIntervalType(DateTimeOffset startDate, RecurrenceInterval intervalType, int amount)
        {

            switch (intervalType)
            {
                case RecurrenceInterval.Minutes:
                    return startDate.AddMinutes(amount);
                case RecurrenceInterval.Hours:
                    return startDate.AddHours(amount);
                case RecurrenceInterval.Days:
                    return startDate.AddDays(amount);
                case RecurrenceInterval.Weeks:
                    return startDate.AddDays(amount * 7);
                case RecurrenceInterval.Months:
                    return startDate.AddMonths(amount);
                default:
                    throw new Exception("Unsupported recurrence interval type encountered");
            }
        }

        /// <summary>
        /// Same stepping as the overload above, but always measured from the schedule's own
        /// StartDate; EnsureValidEndDate uses it to find a fixed-run end date.
        /// </summary>
        private DateTimeOffset OffsetStartDateByTimeOfIntervalType(ISchedulable schedule, int amount)
        {
            switch (schedule.IntervalType)
            {
                case RecurrenceInterval.Minutes:
                    return schedule.StartDate.AddMinutes(amount);
                case RecurrenceInterval.Hours:
                    return schedule.StartDate.AddHours(amount);
                case RecurrenceInterval.Days:
                    return schedule.StartDate.AddDays(amount);
                case RecurrenceInterval.Weeks:
                    return schedule.StartDate.AddDays(amount * 7);
                case RecurrenceInterval.Months:
                    return schedule.StartDate.AddMonths(amount);
                default:
                    throw new Exception("Unsupported recurrence interval type encountered");
            }
        }

        /// <summary>
        /// Returns the number of whole units between startDate and timeToCheck, rounded down. Weeks
        /// are whole days divided by 7, so 20 days gives 2.
        /// </summary>
        private int GetTimeUnitsSinceStart(DateTimeOffset startDate, RecurrenceInterval intervalType,
            DateTimeOffset timeToCheck)
        {
            switch (intervalType)
            {
                case RecurrenceInterval.Minutes:
                    return Convert.ToInt32(Math.Floor((timeToCheck - startDate).TotalMinutes));
                case RecurrenceInterval.Hours:
                    return Convert.ToInt32(Math.Floor((timeToCheck - startDate).TotalHours));
                case RecurrenceInterval.Days:
                    return Convert.ToInt32(Math.Floor((timeToCheck - startDate).TotalDays));
                case RecurrenceInterval.Weeks:
                    return Convert.ToInt32(Math.Floor((timeToCheck - startDate).TotalDays)) / 7;
                case RecurrenceInterval.Months:
                    return GetMonthsSinceStart(startDate, timeToCheck);
                default:
                    throw new Exception("Unsupported recurrence interval type encountered");
            }
        }

        /// <summary>
        /// Uses the calendar month difference, minus one when the day of the month, or the time on
        /// the same day, has not yet reached the start's. Example: start Jan 31 10:00, now Mar 15
        /// gives 2, then 1 because 15 &lt; 31. Errors are logged and give 0.
        /// </summary>
        private int GetMonthsSinceStart(DateTimeOffset startDate, DateTimeOffset currentTime)
        {
            try
            {
                int months = (currentTime.Year - startDate.Year) * 12 + (currentTime.Month - startDate.Month);
                if (currentTime.Day < startDate.Day || (currentTime.Day == startDate.Day && currentTime.TimeOfDay < startDate.TimeOfDay))
                {
                    months--;
                }
                return months;
            }
            catch (Exception ex)
            {
                logger.LogError("GetMonthsSinceStart, Error -> " + ex.Message);
                return 0;
            }
        }

        /// <summary>
        /// Moves StartDate forward one day at a time, keeping its time of day, until it falls on a
        /// listed weekday. A blank list uses the start's own weekday, so nothing moves, and a name
        /// that fails to parse is logged and leaves StartDate as it was.
        /// </summary>
        private void EnsureValidStartDate(ISchedulable schedule)
        {
            try
            {
                var daysOfTheWeek = string.IsNullOrWhiteSpace(schedule.DaysOfWeek)
                    ? new[] { schedule.StartDate.DayOfWeek.ToString() }
                    : schedule.DaysOfWeek.Split(',');
                var weekDays = daysOfTheWeek.Select(d => (int)Enum.Parse(typeof(DayOfWeek), d)).ToArray();
                if (!weekDays.Contains((int)schedule.StartDate.DayOfWeek))
                {
                    while (!weekDays.Contains((int)schedule.StartDate.DayOfWeek))
                    {
                        schedule.StartDate = schedule.StartDate.AddDays(1);
                    }
                }
            }
            catch (Exception ex)
            {
                logger.LogError("EnsureValidStartDate, Error -> " + ex.Message);
            }
        }

        /// <summary>
        /// Normalises end fields by until type. UntilNow, or a schedule that does not repeat,
        /// clears both EndDate and ExactRuns. FixedRuns with no runs or zero runs clears EndDate.
        /// Any other FixedRuns case works out EndDate as the date of the last run. UntilDate and
        /// other cases keep the given EndDate.
        /// </summary>
        private void EnsureValidEndDate(ISchedulable schedule)
        {
            if (schedule.UntilType == RecurrenceType.UntilNow || !schedule.IsRecurring)
            {
                schedule.EndDate = null;
                schedule.ExactRuns = null;
                return;
            }

            if (schedule.UntilType == RecurrenceType.FixedRuns)
            {
                if (!schedule.ExactRuns.HasValue || schedule.ExactRuns == 0)
                {
                    schedule.EndDate = null;
                    return;
                }

                if (schedule.IntervalType == RecurrenceInterval.Weeks)
                {
                    // Weekly schedules need a day-by-day walk, because runs can fall on several
                    // weekdays each week.
                    EnsureEndDateForWeeklySchedules(schedule);
                    if (schedule.EndDate != null && ((DateTimeOffset)schedule.EndDate).Offset != TimeSpan.Zero)
                    {
                        //Correct EndDate Because of no UTC Offset in legacy data
                        var timezone = TimeZoneInfo.FindSystemTimeZoneById(schedule.TimeZoneId);
                        schedule.EndDate = CorrectEndDateTimeZone((DateTimeOffset)schedule.EndDate, timezone, schedule.Id);
                    }
                }
                else
                {
                    // The last run is Interval × (ExactRuns - 1) units after the start. Example:
                    // Days, Interval 2, ExactRuns 4, start Jan 1 gives runs on Jan 1, 3, 5 and 7,
                    // so EndDate is Jan 7.
                    schedule.EndDate = OffsetStartDateByTimeOfIntervalType(schedule, schedule.Interval * ((int)schedule.ExactRuns - 1));
                    if (schedule.EndDate != null && ((DateTimeOffset)schedule.EndDate).Offset != TimeSpan.Zero)
                    {
                        //Correct EndDate Because of no UTC Offset in legacy data
                        var timezone = TimeZoneInfo.FindSystemTimeZoneById(schedule.TimeZoneId);
                        schedule.EndDate = CorrectEndDateTimeZone((DateTimeOffset)schedule.EndDate, timezone, schedule.Id);
                    }
                }
            }
        }

        /// <summary>
        /// Walks run dates forward from StartDate, counting down ExactRuns, and sets EndDate to the
        /// date of the last run. The day list is rotated only when the start's weekday is in it and
        /// is not already first.
        /// </summary>
        private void EnsureEndDateForWeeklySchedules(ISchedulable schedule)
        {
            var daysOfTheWeek = string.IsNullOrWhiteSpace(schedule.DaysOfWeek)
                    ? new[] { schedule.StartDate.DayOfWeek.ToString() }
                    : schedule.DaysOfWeek.Split(',');
            var weekDays = daysOfTheWeek.Select(d => (int)Enum.Parse(typeof(DayOfWeek), d)).ToArray();
            if (weekDays[0] != (int)schedule.StartDate.DayOfWeek && weekDays.Contains((int)schedule.StartDate.DayOfWeek))
            {
                daysOfTheWeek = ReorderDaysOfWeek(schedule.StartDate, daysOfTheWeek);
                weekDays = daysOfTheWeek.Select(d => (int)Enum.Parse(typeof(DayOfWeek), d)).ToArray();
            }

            var runInstanceDate = schedule.StartDate;
            var numOfInstancesRemaining = schedule.ExactRuns;
            if (weekDays.Count() == 1)
            {
                // Example with one listed day: ExactRuns 3, Interval 2 gives StartDate plus 28
                // days. An Interval of 1 or less steps a single week, and ExactRuns below one
                // leaves EndDate unchanged.
                while (numOfInstancesRemaining-- > 0)
                {
                    if (numOfInstancesRemaining == 0)
                    {
                        schedule.EndDate = runInstanceDate;
                        break;
                    }

                    // With one weekday, each run is 7 × Interval days after the one before,
                    // matching the step used in GetNextExecution.
                    runInstanceDate = schedule.Interval > 1
                        ? runInstanceDate.AddDays(7 * schedule.Interval)
                        : runInstanceDate.AddDays(7);
                }
                return;
            }

            // Each pass covers one block. It walks day by day up to the last listed weekday,
            // counting listed days, then jumps to the next first listed day and skips Interval - 1
            // weeks. Example: Monday,Wednesday,Friday, start Monday, Interval 2, ExactRuns 4: Mon,
            // Wed and Fri count three runs, and the fourth is the Monday 14 days after the start.
            while (numOfInstancesRemaining != 0)
            {
                while ((int)runInstanceDate.DayOfWeek != weekDays[weekDays.Length - 1])
                {
                    if (weekDays.Contains((int)runInstanceDate.DayOfWeek))
                    {
                        numOfInstancesRemaining--;
                        if (numOfInstancesRemaining == 0)
                        {
                            schedule.EndDate = runInstanceDate;
                            return;
                        }
                    }

                    runInstanceDate = runInstanceDate.AddDays(1);
                }

                // The inner loop stops on the last listed weekday without counting it, so that day
                // is counted here.
                if (weekDays.Contains((int)runInstanceDate.DayOfWeek))
                {
                    numOfInstancesRemaining--;
                    if (numOfInstancesRemaining == 0)
                    {
                        schedule.EndDate = runInstanceDate;
                        return;
                    }
                }

                while ((int)runInstanceDate.DayOfWeek != weekDays[0])
                {
                    runInstanceDate = runInstanceDate.AddDays(1);
                }

                if (schedule.Interval > 1)
                {
                    runInstanceDate = runInstanceDate.AddDays(7 * (schedule.Interval - 1));
                }
            }
        }

        /// <summary>
        /// Returns the first problem found, checked in this order. A schedule already marked
        /// configured passes at once. A start before the current UTC instant fails. For repeating
        /// schedules only, a non-positive interval, a weekly schedule without days, an until-date
        /// schedule with a missing or earlier end, and a fixed-run schedule with ExactRuns of zero
        /// each fail. A null ExactRuns is not rejected.
        /// </summary>
        public ConfigureScheduleStatus ValidateSchedule(ISchedulable schedule)
        {
            schedule = schedule ?? throw new ArgumentNullException(nameof(schedule));

            if (schedule.IsConfigured)
            {
                return ConfigureScheduleStatus.Configured;
            }

            if (schedule.StartDate < DateTimeOffset.UtcNow)
            {
                return ConfigureScheduleStatus.InvalidStartDate;
            }

            if (schedule.IsRecurring)
            {
                if (schedule.Interval <= 0)
                {
                    return ConfigureScheduleStatus.InvalidInterval;
                }

                if (schedule.IntervalType == RecurrenceInterval.Weeks && string.IsNullOrWhiteSpace(schedule.DaysOfWeek))
                {
                    return ConfigureScheduleStatus.InvalidDaysOfWeek;
                }

                // The explicit null test is needed because StartDate > null is false and would let
                // a missing end date pass.
                if (schedule.UntilType == RecurrenceType.UntilDate && (schedule.EndDate == null || schedule.StartDate > schedule.EndDate))
                {
                    return ConfigureScheduleStatus.InvalidEndDate;
                }

                if (schedule.UntilType == RecurrenceType.FixedRuns && schedule.ExactRuns == 0)
                {
                    return ConfigureScheduleStatus.InvalidExactRuns;
                }
            }

            return ConfigureScheduleStatus.Configured;
        }
    }
}
