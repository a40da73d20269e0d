/*
 * Loads the entity with the given key into an existing model.
 */
namespace FoxCentral.Web.DataServices.Entities;

public interface IEntityFetchService<in TKey, in TModel>
{
    Task Load(TKey entityKey, TModel model);
}
