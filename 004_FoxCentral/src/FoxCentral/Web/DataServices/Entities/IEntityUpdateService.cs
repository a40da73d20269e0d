/*
 * Saves the changes carried by a view model to its entity.
 */
namespace FoxCentral.Web.DataServices.Entities;

public interface IEntityUpdateService<in TModel>
{
    Task UpdateEntity(TModel viewModel);
}
