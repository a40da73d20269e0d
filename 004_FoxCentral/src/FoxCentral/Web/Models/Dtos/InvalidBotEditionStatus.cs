/*
 * Result of a bot edition check: botflows and jobs, each grouped with the invalid bots it
 * references by name, plus a message and solution text.
 */
namespace FoxCentral.Web.Models.Dtos;

public class InvalidBotEditionStatus
{
    public List<InvalidBotBotflowAssociation>? InvalidBotBotflows { get; set; }
    public List<InvalidBotJobAssociation>? InvalidBotJobs { get; set; }
    public string Message { get; set; } = null!;
    public string Solution { get; set; } = null!;
}

public class InvalidBotBotflowAssociation
{
    public string BotflowName { get; set; } = null!;
    public List<InvalidBotAssociation>? InvalidBots { get; set; }
}
public class InvalidBotJobAssociation
{
    public string JobName { get; set; } = null!;
    public List<InvalidBotAssociation>? InvalidBots { get; set; }
}
public class InvalidBotAssociation
{
    public string Name { get; set; } = null!;
}
