using MireNix.Infrastructure.DAL;
using MireNix.CsvReader;
using MireNix.Web.DataServices.Entities.JobData;
using MireNix.Domain;
using Microsoft.EntityFrameworkCore;

namespace MireNix.Web.DataServices.Components.DataSetRecords
{
    public static class DataSetGridComponentLoaderFactory
    {

        /// <summary>
        /// Wires the loader to the static stream and CSV helpers below, so the loader itself needs
        /// no database or parsing code.
        /// </summary>
        public static IComponentLoader<IDataSetGridComponent, IJobDataHeadersModel> Build(MireNixContext context, ICsvReader csvReader)
        {
            return new DataSetGridComponentLoader(context, GetDataStream, ReadDataStream, csvReader);
        }

        /// <summary>
        /// FirstAsync throws if no JobData matches the id; the returned stream is not disposed
        /// here, so its lifetime passes to the caller.
        /// </summary>
        public static async Task<Stream> GetDataStream(MireNixContext ctx, IJobDataViewModel vm)
        {
            var data = await ctx.JobData
                .Include(x => x.DataFile)
                .ThenInclude(x => x.Content)
                .FirstAsync(x => x.Id == vm.JobDataId);
            var contentRaw = data.DataFile.Content.GetStream();
            return contentRaw;
        }

        public static IEnumerable<IEnumerable<string>> ReadDataStream(Stream stream, ICsvReader reader)
        {
            return reader.ReadCsvLines(stream);
        }
    }
}
