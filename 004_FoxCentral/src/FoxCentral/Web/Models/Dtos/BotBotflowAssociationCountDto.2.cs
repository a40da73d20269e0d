/*
 * Counts of published and unpublished botflows, and of published jobs, linked to one bot.
 */
namespace FoxCentral.Web.Models.Dtos;

public class BotBotflowAssociationCountDto
{
    public int PublishedBotflowAssociationCount { get; set; }
    public int UnpublishedBotflowAssociationCount { get; set; }
    public int PublishedJobAssociationCount { get; set; }
}
