namespace FoxCentral.Web.Models.Dtos;

/// <summary>
/// Database storage figures; zero in either field has the special meaning documented on the
/// property.
/// </summary>
public class DbCapacityOverviewDto
{
    /// <summary>
    /// Set to 0 if no storage is used by the DB.
    /// </summary>
    public double Usage { get; set; }

    /// <summary>
    /// Set to 0 if DB capacity is unlimited -- either by Express Edition or by lack of configuration.
    /// </summary>
    public double Capacity { get; set; }
}
