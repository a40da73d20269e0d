/*
 * Builds a SelectListService over a given query of entities.
 */
namespace FoxCentral.Web.DataServices.Components.SelectLists;

public interface ISelectListServiceFactory<TEntity>
{
    SelectListService<TEntity> BuildSelectListService(IQueryable<TEntity> dataQueryable);
}
