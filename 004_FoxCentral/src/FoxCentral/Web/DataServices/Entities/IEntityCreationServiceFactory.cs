/*
 * Creates an entity creation service bound to a given data source.
 */
namespace FoxCentral.Web.DataServices.Entities;

public interface IEntityCreationServiceFactory<in TDataSource, in TModel>
{
    IEntityCreationService<TModel> Build(TDataSource dataSource);
}
