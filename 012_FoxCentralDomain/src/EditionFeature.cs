/*
 * Assigns a string value to one feature id, with an optional overridable flag.
 */
namespace FoxCentral.Domain
{
    public class EditionFeature
    {
        public int Id { get; set; }
        public FeatureId FeatureId { get; set; }
        public string FeatureValue { get; set; }
        public bool? FeatureOverridable { get; set; }
    }
}
