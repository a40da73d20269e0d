namespace FoxCentral.Domain
{
    /// <summary>
    /// Edition ids of the licensing service as the licence rules read them; the values are those of
    /// <see cref="LicenseEditionType"/>.
    /// </summary>
    public enum RpaGatewayEditionEnum
    {
        MireNixEnterprise = LicenseEditionType.EnterpriseEdition,
        MireNixPartner = LicenseEditionType.StandardEdition,
        MireNixBot = LicenseEditionType.BotEdition,
    }
}
