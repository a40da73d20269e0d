/*
 * Payload for a bot update through the stored procedure; FoxRepository.UpdateBot sends its ToJson
 * output as the @jsonQ parameter.
 */
using FoxCentral.Domain.SpCommand;

namespace FoxCentral.Domain.Dtos;

public class UpdateBotDto : GenericStoreProcedureType
{
    public int Id { get; set; }
    public string RoleName { get; set; } = null!;
    public string MachineName { get; set; } = null!;
    public string Status { get; set; } = null!;
    public bool EnabledFlag { get; set; }

    public UpdateBotDto()
    {
        // Every instance carries this type string before it is serialized.
        Type = "StterUpdateDetails";
    }

    public override string ToJson()
    {
        return base.ToJson();
    }
}
