/*
 * Fills a component from a view model asynchronously; both type parameters are contravariant.
 */
namespace FoxCentral.Web.DataServices.Components;

public interface IComponentLoader<in TComponent, in TViewModel>
{
    Task LoadComponent(TComponent component, TViewModel viewModel);
}
