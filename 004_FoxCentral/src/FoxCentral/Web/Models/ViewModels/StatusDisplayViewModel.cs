/*
 * Pairs a class name with display text; the constructor sets both, and both stay publicly
 * settable.
 */
namespace FoxCentral.Web.Models.ViewModels
{
    public class StatusDisplayViewModel
    {
        public string ClassName { get; set; }

        public string DisplayValue { get; set; }

        public StatusDisplayViewModel(string className, string displayValue)
        {
            ClassName = className;
            DisplayValue = displayValue;
        }
    }
}
