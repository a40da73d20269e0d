namespace FoxCentral.Domain
{
    /// <summary>
    /// Edition features as the licence rules read them; the roles mode is carried by the licensing
    /// model feature (value 4 = <see cref="LicensingModel.BotRole"/>).
    /// </summary>
    public enum LicenseFeatureEnum
    {
        RolesMode = FeatureId.LicensingModel,
    }
}
