/*
 * Header and data rows of a dataset as strings, ready for a grid.
 */
namespace FoxCentral.Web.DataServices.Components.DataSetRecords;

public interface IDataSetGridComponent
{
    IEnumerable<string> HeaderRow { get; set; }
    IEnumerable<IEnumerable<string>> DataRows { get; set; }
}
