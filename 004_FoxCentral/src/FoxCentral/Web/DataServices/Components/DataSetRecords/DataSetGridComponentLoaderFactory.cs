/*
 * Builds the grid loader with this class's own static methods as its stream-loading and parsing
 * delegates. GetDataStream fetches the job data by id and returns its file content as a stream.
 */
using FoxCentral.Infrastructure.DAL;
using MireNix.CsvReader;
using FoxCentral.Web.DataServices.Entities.JobData;
using FoxCentral.Domain;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.DataServices.Components.DataSetRecords
{
    public static class DataSetGridComponentLoaderFactory
    {

        public static IComponentLoader<IDataSetGridComponent, IJobDataHeadersModel> Build(FoxCentralContext context, ICsvReader csvReader)
        {
            return new DataSetGridComponentLoader(context, GetDataStream, ReadDataStream, csvReader);
        }

        public static async Task<Stream> GetDataStream(FoxCentralContext ctx, IJobDataViewModel vm)
        {
            // Include and ThenInclude populate DataFile and its Content in one query. FirstAsync
            // throws if no job data has the id.
            var data = await ctx.JobData
                .Include(x => x.DataFile)
                .ThenInclude(x => x.Content)
                .FirstAsync(x => x.Id == vm.JobDataId);
            var contentRaw = data.DataFile.Content.GetStream();
            return contentRaw;
        }

        public static IEnumerable<IEnumerable<string>> ReadDataStream(Stream stream, ICsvReader reader)
        {
            // Parsing is passed straight to the reader, and the result is enumerated by the
            // loader.
            return reader.ReadCsvLines(stream);
        }
    }
}
