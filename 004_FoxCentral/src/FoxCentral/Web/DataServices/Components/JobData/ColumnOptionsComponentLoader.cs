/*
 * Fills the column-options component with one entry per header cell of the data-set grid, in
 * header order. Every entry starts selected and typed as string.
 */
using System.Linq;
using System.Threading.Tasks;
using FoxCentral.Integration.Models;
using FoxCentral.Web.DataServices.Components.DataSetRecords;
using FoxCentral.Web.DataServices.Entities.JobData;

namespace FoxCentral.Web.DataServices.Components.JobData;

public class ColumnOptionsComponentLoader : IComponentLoader<
    IJobDataColumnOptionsViewModel,
    IDataSetGridComponent>
{
    public Task LoadComponent(IJobDataColumnOptionsViewModel component,
                              IDataSetGridComponent viewModel)
    {
        string[] headerCells = viewModel.HeaderRow.ToArray();
        // ColumnIndex is the cell's position in the header row, so headers ["Name", "Age"] give
        // entries with indexes 0 and 1. Entries are appended after anything already in
        // ColumnInfos.
        for (int columnIndex = 0; columnIndex < headerCells.Length; columnIndex++)
        {
            component.ColumnInfos.Add(new ColumnInfoViewModel
            {
                Selected = true,
                ColumnName = headerCells[columnIndex],
                DataType = CRecordDataType.String,
                ColumnIndex = columnIndex
            });
        }

        return Task.CompletedTask;
    }
}
