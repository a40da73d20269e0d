/*
 * Fills a data-set grid component with a header row and data rows taken from CSV content. Loading
 * the stream and parsing it are injected as delegates, which the factory supplies.
 */
using FoxCentral.Infrastructure.DAL;
using MireNix.CsvReader;
using FoxCentral.Web.DataServices.Entities.JobData;

namespace FoxCentral.Web.DataServices.Components.DataSetRecords
{
    public class DataSetGridComponentLoader : IComponentLoader<IDataSetGridComponent, IJobDataHeadersModel>
    {
        private readonly FoxCentralContext context;
        private readonly Func<FoxCentralContext, IJobDataViewModel, Task<Stream>> loadDataRowsStream;
        private readonly Func<Stream, ICsvReader, IEnumerable<IEnumerable<string>>> readCsvStream;
        private readonly ICsvReader csvReader;

        public DataSetGridComponentLoader(
            FoxCentralContext context,
            Func<FoxCentralContext, IJobDataViewModel, Task<Stream>> loadDataRowsStream,
            Func<Stream, ICsvReader, IEnumerable<IEnumerable<string>>> readCsvStream,
            ICsvReader csvReader)
        {
            this.context = context;
            this.loadDataRowsStream = loadDataRowsStream;
            this.readCsvStream = readCsvStream;
            this.csvReader = csvReader;
        }

        public async Task LoadComponent(IDataSetGridComponent component, IJobDataHeadersModel viewModel)
        {
            var rowsStream = await loadDataRowsStream(context, viewModel);
            var lines = readCsvStream(rowsStream, csvReader).ToList();
            if (viewModel.HasHeaders)
            {
                // The header is padded to the widest row. For example, a 3-field header with a
                // widest row of 5 gains col_3 and col_4. Max throws if the file yields no lines.
                var maxColumn = lines.Max(x => x.Count());
                var header = lines.First().ToList();
                for (var i = header.Count; i < maxColumn;  i++)
                {
                    header.Add($"col_{i}");
                }
                component.HeaderRow = header;
                // The header line is excluded from the data rows.
                component.DataRows = lines.Skip(1);
                return;
            }
            
            var columns = new List<string>();
            // Without headers, every column gets a generated name: a widest row of 4 gives col_0
            // through col_3.
            var count = lines.Max(x => x.Count());
            for (var i = 0; i < count;  i++)
            {
                columns.Add($"col_{i}");
            }
            component.HeaderRow = columns;
            component.DataRows = lines;
        }

    }
}
