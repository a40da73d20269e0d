/*
 * Adds a new entity built from a view model.
 */
namespace FoxCentral.Web.DataServices.Entities;

public interface IEntityCreationService<in TModel>
{
    Task AddNewEntity(TModel viewModel);
}
