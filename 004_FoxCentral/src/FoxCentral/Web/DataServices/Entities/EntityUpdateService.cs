/*
 * Updates a stored entity from a model through delegates: a query finds the entity for the model,
 * a mapper copies the model onto it, and a commit saves. The commit is given only the data source,
 * not the entity, so it saves whatever changes the data source holds.
 */
using System;
using System.Threading.Tasks;

namespace FoxCentral.Web.DataServices.Entities
{
  public class EntityUpdateService<TDataSource, TEntity, TModel> : IEntityUpdateService<TModel>
  {
    protected readonly TDataSource DataSource;

    /// <summary>
    /// The query gets the whole model, so it chooses which values identify the entity.
    /// </summary>
    private readonly Func<TDataSource, TModel, Task<TEntity>> entityQuery;

    protected readonly Action<TModel, TEntity> JobMapper;

    protected readonly Func<TDataSource, Task> CommitAction;


    public EntityUpdateService(
      TDataSource dataSource,
      Func<TDataSource, TModel, Task<TEntity>> entityQuery,
      Action<TModel, TEntity> jobMapper,
      Func<TDataSource, Task> commitAction
    )
    {
      DataSource = dataSource;

      this.entityQuery = entityQuery;
      JobMapper = jobMapper;

      CommitAction = commitAction;
    }

    /// <summary>
    /// Fetches the entity, applies the model to it, then commits; a missing entity throws before
    /// anything is changed.
    /// </summary>
    public async Task UpdateEntity(TModel viewModel)
    {
      var entity = await entityQuery(DataSource, viewModel);

      if (entity == null)
      {
        throw new InvalidOperationException("No entity was returned by the data source to be updated.");
      }

      JobMapper(viewModel, entity);

      // Runs only after mapping succeeds.
      await CommitAction(DataSource);
    }
  }
}
