using Autofac;

namespace MireNix.CsvReader
{
    /// <summary>
    /// Module to encapsulate the ICsvReader and CsvReader definitions,
    /// and exports an ICsvReader interface for use with Autofac.
    /// </summary>
    public class CsvReaderModule : Module
    {

        /// <summary>
        /// Registers the Module with specified ContainerBuilder.
        /// </summary>
        /// <param name="builder"></param>
        protected override void Load(ContainerBuilder builder)
        {
            // With no lifetime given, Autofac uses its default and creates a new CsvReader for
            // each dependency that resolves ICsvReader.
            builder.RegisterType<CsvReader>().As<ICsvReader>();
        }

    }
}
