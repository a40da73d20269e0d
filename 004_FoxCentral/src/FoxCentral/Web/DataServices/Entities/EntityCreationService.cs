/*
 * Creates an entity from a view model using delegates the caller supplies. The model is mapped to
 * an entity, that entity's changes are staged against the data source, and the staged changes are
 * committed. The saved entity is then mapped back into the same model, and each post-commit action
 * runs on that model in turn, each one awaited before the next starts.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace FoxCentral.Web.DataServices.Entities
{
  public class EntityCreationService<TDataSource, TStage, TEntity, TModel>
    : IEntityCreationService<TModel>
  {
    protected readonly TDataSource DataSource;

    protected readonly Func<TModel, TEntity> Mapper;
    protected readonly Action<TEntity, TModel> ModelMapper;

    private readonly Func<TDataSource, TEntity, TStage> stageChanges;

    protected readonly Func<TDataSource, TStage, Task> CommitAction;

    protected readonly IEnumerable<Func<TModel, Task>> PostCommitActions;

    public EntityCreationService(
      TDataSource dataSource,
      Func<TModel, TEntity> entityMapper,
      Action<TEntity, TModel> modelMapper,
      Func<TDataSource, TEntity, TStage> stageChanges,
      Func<TDataSource, TStage, Task> commitAction,
      IEnumerable<Func<TModel, Task>> postCommitActions
    )
    {
      DataSource = dataSource;

      Mapper = entityMapper;
      ModelMapper = modelMapper;

      this.stageChanges = stageChanges;

      CommitAction = commitAction;

      PostCommitActions = postCommitActions;
    }

    public async Task AddNewEntity(TModel viewModel)
    {
      var entity = Mapper(viewModel);

      var stagedChanges = stageChanges(DataSource, entity);

      await CommitAction(DataSource, stagedChanges);

      // This runs only after the commit, so anything the commit wrote onto the entity is copied
      // into the model before the post-commit actions read it.
      ModelMapper(entity, viewModel);
      foreach (var action in PostCommitActions)
      {
        await action(viewModel);
      }
    }
  }
}
