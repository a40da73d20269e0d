/*
 * Applies domain specifications to in-memory lists through Where and checks which entities pass.
 * The bot-name specification needs an exact, case-sensitive match and rejects a whitespace name.
 * Job visibility depends on the user's role and on the users listed for each job.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.Bots;
using FoxCentral.Domain.Specifications.Job;
using Xunit;

namespace FoxCentral.Infrastructure.Tests;

public class SpecificationTests
{
    [Fact]
    public void BotHasName_FindsOnlyTheExactName()
    {
        // A lower-case name and a null name are included to show that only the exact match passes.
        var bots = new List<Bot> { new() { Name = "Alpha" }, new() { Name = "alpha" }, new() { Name = null } }.AsQueryable();

        var found = bots.Where(new BotHasNameSpecification("Alpha")).ToList();

        Assert.Single(found);
        Assert.Equal("Alpha", found[0].Name);
        Assert.Throws<ArgumentOutOfRangeException>(() => new BotHasNameSpecification(" "));
    }

    [Fact]
    public void JobUserHasPermission_FollowsRoleAndExplicitUsers()
    {
        // One job is open to all designers, one lists user 7, and one grants nobody.
        var open = new Job { Id = 1, AllDesignersAllowed = true };
        var listed = new Job { Id = 2, JobBotflowUsers = new List<JobBotflowUser> { new() { UserId = 7 } } };
        var closed = new Job { Id = 3 };
        var jobs = new List<Job> { open, listed, closed }.AsQueryable();

        int[] Visible(UserRole role, int id) =>
            jobs.Where(new JobUserHasPermissionSpecification(new FoxCentralUser { Id = id, Role = role })).Select(j => j.Id).ToArray();

        // An administrator sees all three jobs. A designer sees only the open one. Participant 7
        // sees only the job that lists them, not the open one.
        Assert.Equal(new[] { 1, 2, 3 }, Visible(UserRole.Administrator, 1));
        Assert.Equal(new[] { 1 }, Visible(UserRole.Designer, 1));
        Assert.Equal(new[] { 2 }, Visible(UserRole.Participant, 7));
    }
}
