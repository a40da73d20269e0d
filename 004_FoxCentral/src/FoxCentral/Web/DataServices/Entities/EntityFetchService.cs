/*
 * Loads one entity by key through a lookup delegate and copies it into a model the caller already
 * holds, so the model is filled in place rather than returned.
 */
using System;
using System.Threading.Tasks;

namespace FoxCentral.Web.DataServices.Entities
{
  public class EntityFetchService<TDataSource, TKey, TEntity, TModel> : IEntityFetchService<TKey, TModel>
  {
    protected readonly TDataSource DataSource;
    protected readonly Func<TDataSource, TKey, Task<TEntity>> FindEntity;
    protected readonly Action<TEntity, TModel> Mapper;

    public EntityFetchService(TDataSource dataSource,
      Func<TDataSource, TKey, System.Threading.Tasks.Task<TEntity>> findEntity,
      Action<TEntity, TModel> mapper
    )
    {
      DataSource = dataSource;
      FindEntity = findEntity;
      Mapper = mapper;
    }

    public async Task Load(TKey entityKey, TModel model)
    {
      var entity = await FindEntity(DataSource, entityKey);
      // Whatever FindEntity returns is passed to the mapper unchecked, including null.
      Mapper(entity, model);
    }
  }
}
