/*
 * Builds a SelectListService tied to both an entity type and a view model type.
 */
namespace FoxCentral.Web.DataServices.Components.SelectLists;

public interface IViewModelSelectListServiceFactory<TEntity, TViewModel>
{
    ViewModelSelectListService<TEntity, TViewModel> BuildSelectListService();
}
