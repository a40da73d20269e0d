/*
 * Tests ScheduleHelper's validation, next-run calculation and schedule creation, plus the UTC
 * strings that the schedule form shows. Weekly builds a recurring weekly schedule that starts
 * tomorrow and ends in 30 days, and that schedule validates as Configured. Each test changes one
 * or more fields to reach another status or a specific next run time.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Helpers;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace FoxCentral.Web.Tests;

public class ScheduleValidationTests
{
    // Validation reads only the schedule; the context is never opened.
    private static readonly ScheduleHelper Helper = new ScheduleHelper(
        new FoxCentralContext(new DbContextOptionsBuilder<FoxCentralContext>().UseSqlServer("Server=127.0.0.1;Database=unused").Options),
        NullLoggerFactory.Instance);

    /// <summary>
    /// The change runs after the defaults are set, so it can override them or read them; the
    /// end-date case reads StartDate this way.
    /// </summary>
    private static Schedule Weekly(Action<Schedule> change)
    {
        var schedule = new Schedule
        {
            StartDate = DateTimeOffset.UtcNow.AddDays(1),
            IsRecurring = true,
            Interval = 1,
            IntervalType = RecurrenceInterval.Weeks,
            DaysOfWeek = "Monday",
            UntilType = RecurrenceType.UntilEndDate,
            EndDate = DateTimeOffset.UtcNow.AddDays(30),
        };
        change(schedule);
        return schedule;
    }

    [Fact]
    public void WeeklyScheduleWithDaysAndEndDateIsConfigured()
    {
        Assert.Equal(ConfigureScheduleStatus.Configured, Helper.ValidateSchedule(Weekly(_ => { })));
    }

    [Fact]
    public void StartInThePastIsInvalid()
    {
        // A start only one minute in the past is already rejected.
        Assert.Equal(ConfigureScheduleStatus.InvalidStartDate, Helper.ValidateSchedule(Weekly(s => s.StartDate = DateTimeOffset.UtcNow.AddMinutes(-1))));
    }

    [Fact]
    public void RecurringRulesAreChecked()
    {
        // Each line breaks one rule: a zero interval, blank days of week, an end date before the
        // start, and zero runs when UntilType asks for an exact count.
        Assert.Equal(ConfigureScheduleStatus.InvalidInterval, Helper.ValidateSchedule(Weekly(s => s.Interval = 0)));
        Assert.Equal(ConfigureScheduleStatus.InvalidDaysOfWeek, Helper.ValidateSchedule(Weekly(s => s.DaysOfWeek = " ")));
        Assert.Equal(ConfigureScheduleStatus.InvalidEndDate, Helper.ValidateSchedule(Weekly(s => s.EndDate = s.StartDate.AddDays(-1))));
        Assert.Equal(ConfigureScheduleStatus.InvalidExactRuns, Helper.ValidateSchedule(Weekly(s => { s.UntilType = RecurrenceType.ExactRuns; s.ExactRuns = 0; })));
    }

    [Fact]
    public void NoRunIsDueAfterTheEndDate()
    {
        // Worked example: the schedule is hourly from yesterday, and the last run was 30 minutes
        // ago. The next run would fall 30 minutes from now, but the end date is only 10 minutes
        // from now, so nothing is due.
        var lastRun = DateTimeOffset.UtcNow.AddMinutes(-30);
        var hourly = Weekly(s =>
        {
            s.StartDate = lastRun.AddDays(-1);
            s.IntervalType = RecurrenceInterval.Hours;
            s.LastExecutionDate = lastRun;
            s.EndDate = lastRun.AddMinutes(40);
            s.TimeZoneId = "UTC";
        });

        Assert.Null(Helper.GetNextExecution(hourly, DateTimeOffset.UtcNow));
    }

    [Fact]
    public void ANewScheduleRunsInStepsFromItsStart_BeforeItsFirstRun()
    {
        var now = DateTimeOffset.UtcNow;
        // The start is cut to the minute, given 7 seconds, and moved back 62 minutes, so it is not
        // aligned with now. For example, now at 10:30:45 gives a start of 09:28:07, with due times
        // at 09:43:07, 09:58:07 and so on.
        var start = new DateTimeOffset(now.Year, now.Month, now.Day, now.Hour, now.Minute, 7, TimeSpan.Zero).AddMinutes(-62);
        var schedule = Helper.CreateSchedule(new FoxCentral.Web.Models.Dtos.ScheduleDto
        {
            StartDate = start, IsRecurring = true, Interval = 15, IntervalType = RecurrenceInterval.Minutes,
            UntilType = RecurrenceType.UntilNow, TimeZoneId = "UTC",
        }, 1);

        var next = Helper.GetNextExecution(schedule, now);

        // The next run must fall a whole number of 15-minute steps after the start, seconds
        // included, rather than at now or at a rounded time.
        Assert.Equal(TimeSpan.Zero, TimeSpan.FromTicks((next.Value - start).Ticks % TimeSpan.FromMinutes(15).Ticks));
    }

    [Fact]
    public void FormDatesAreShownInUtc()
    {
        // Dates at 10:00 with a +2 hour offset must show as 08:00 UTC, with milliseconds and a Z
        // suffix.
        var form = new FoxCentral.Web.Models.ViewModels.ScheduleViewModel
        {
            StartDate = new DateTimeOffset(2030, 1, 2, 10, 0, 0, TimeSpan.FromHours(2)),
            EndDate = new DateTimeOffset(2030, 2, 2, 10, 0, 0, TimeSpan.FromHours(2)),
        };

        Assert.Equal("2030-01-02T08:00:00.000Z", form.StartDateStringInput);
        Assert.Equal("2030-02-02T08:00:00.000Z", form.EndDateStringInput);
    }
}
