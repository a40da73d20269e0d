/*
 * Builds the configured services for job data records. Two creation services turn either an
 * uploaded file or a network file location into a new JobData row. An update service changes the
 * header flag, and a fetch/update pair reads and writes the per-column options. Each builder gives
 * the generic service a lookup or mapping delegate and a save delegate that work on the same
 * FoxCentralContext. The two creation services differ only in their mapping step, and after the
 * commit both run the same state-manager notification. Column options move between the view and
 * the database as ColumnInfoViewModel rows, copied field by field to and from ColumnOption
 * entities.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.JobData;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Web.StateManagement;
using System.ComponentModel;
using FoxCentral.Integration.Models;
using FoxCentral.Web.Helpers;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.DataServices.Entities.JobData;

/// <summary>
/// One editable row per data column, carrying the same five values as a stored ColumnOption; the
/// DisplayName attributes supply the labels that forms show.
/// </summary>
public class ColumnInfoViewModel
{
    [DisplayName("Column index")]
    public int ColumnIndex { get; set; }

    public bool Selected { get; set; }

    [DisplayName("Data type")]
    public CRecordDataType DataType { get; set; }

    [DisplayName("Data format")]
    public string? DataFormat { get; set; }

    [DisplayName("Column name")]
    public string? ColumnName { get; set; }
}

public static class JobDataServiceFactory
{
    public static IEntityCreationService<IJobDataUploadViewModel> BuildUploadService(
        FoxCentralContext dataSource,
        IStateManagerClient stateManagerClient
    ) =>
        new EntityCreationService<FoxCentralContext, DbSet<Domain.JobData>, Domain.JobData, IJobDataUploadViewModel>(
            dataSource,
            MapUploadViewModel,
            UpdateViewModel,
            AddToDbSet,
            SaveChangesAsync,
            BuildPostCommitActions(stateManagerClient)
        );

    /// <summary>
    /// Passing MapUploadViewModel here binds the IJobDataSelectViewModel overload, so the file
    /// comes from a network location instead of an upload; every other step matches the upload
    /// service.
    /// </summary>
    public static IEntityCreationService<IJobDataSelectViewModel> BuildSelectService(
        FoxCentralContext dataSource,
        IStateManagerClient stateManagerClient
    ) =>
        new EntityCreationService<FoxCentralContext, DbSet<Domain.JobData>, Domain.JobData, IJobDataSelectViewModel>(
            dataSource,
            MapUploadViewModel,
            UpdateViewModel,
            AddToDbSet,
            SaveChangesAsync,
            BuildPostCommitActions(stateManagerClient)
        );

    /// <summary>
    /// Changes only HasHeaders on the record whose Id matches model.JobDataId; no other field is
    /// touched.
    /// </summary>
    public static IEntityUpdateService<IJobDataHeadersModel> BuildUpdateHeadersService(FoxCentralContext dataSource) =>
        new EntityUpdateService<FoxCentralContext, Domain.JobData, IJobDataHeadersModel>(
            dataSource,
            async (context, model) =>
                await context.JobData.FirstOrDefaultAsync(new JobDataHasIdSpecification(model.JobDataId)),
            (model, entity) => { entity.HasHeaders = model.HasHeaders; },
            ctx => ctx.SaveChangesAsync()
        );

    /// <summary>
    /// Loads a record by Id with its column options and data file included, so the mapper below can
    /// read both.
    /// </summary>
    public static IEntityFetchService<int, IJobDataColumnOptionsViewModel> BuildFetchColumnOptionsService(
        FoxCentralContext dataSource) =>
        new EntityFetchService<FoxCentralContext, int, Domain.JobData, IJobDataColumnOptionsViewModel>(
            dataSource,
            async (ctx, key) =>
                await ctx.JobData
                    .Include(x => x.ColumnOptions)
                    .Include(x => x.DataFile)
                    .FirstOrDefaultAsync(new JobDataHasIdSpecification(key)),
            (entity, model) =>
            {
                model.HasHeaders = entity.HasHeaders;
                model.JobDataId = entity.Id;
                // A record with no data file shows an empty file name rather than null.
                model.FileName = entity.DataFile != null ? entity.DataFile.FileName : "";
                model.DataSetTitle = entity.DataSetTitle;
                // Options keep their stored order, and a null collection yields an empty list, so
                // the view always receives a list.
                model.ColumnInfos = entity.ColumnOptions?.Select(x => new ColumnInfoViewModel
                {
                    Selected = x.Selected,
                    ColumnIndex = x.ColumnIndex,
                    ColumnName = x.ColumnName,
                    DataType = x.DataType,
                    DataFormat = x.DataFormat
                }).ToList() ?? new List<ColumnInfoViewModel>();
            }
        );

    public static IEntityUpdateService<IJobDataColumnOptionsViewModel> BuildUpdateColumnOptionsService(
        FoxCentralContext dataSource) =>
        new EntityUpdateService<FoxCentralContext, Domain.JobData, IJobDataColumnOptionsViewModel>(
            dataSource,
            async (context, model) =>
                await context.JobData.FirstOrDefaultAsync(new JobDataHasIdSpecification(model.JobDataId)),
            (model, entity) =>
            {
                // Replaces the whole option collection with a list built from the submitted rows,
                // so options missing from the model are no longer in the entity's collection.
                entity.ColumnOptions = model.ColumnInfos.Select(x => new ColumnOption
                {
                    ColumnIndex = x.ColumnIndex,
                    ColumnName = x.ColumnName,
                    DataFormat = x.DataFormat,
                    DataType = x.DataType,
                    Selected = x.Selected
                }).ToList();
            },
            ctx => ctx.SaveChangesAsync()
        );

    public static Domain.JobData MapUploadViewModel(IJobDataUploadViewModel vm)
    {
        // The two overloads differ only in where the Domain.File comes from; both then pass the
        // title and file to MapJobData.
        var file = FileHelper.GetFile(vm.DataFileUpload);
        return MapJobData(vm.DataSetTitle, file);
    }

    public static Domain.JobData MapUploadViewModel(IJobDataSelectViewModel vm)
    {
        var file = FileHelper.GetNetworkFile(vm.FileLocation);
        return MapJobData(vm.DataSetTitle, file);
    }

    public static void UpdateViewModel(Domain.JobData entity, IJobDataViewModel viewModel)
    {
        // Copies the record's Id back to the view model so the caller can refer to the created
        // row.
        viewModel.JobDataId = entity.Id;
    }

    private static Domain.JobData MapJobData(string? title, Domain.File file)
    {
        var jobData = new Domain.JobData
        {
            DataFile = file,
            DataSetTitle = title
        };
        return jobData;
    }

    public static DbSet<Domain.JobData> AddToDbSet(FoxCentralContext ctx, Domain.JobData entity)
    {
        ctx.JobData.Add(entity);
        // Returns the set so it can be passed on to SaveChangesAsync, which ignores it and saves
        // the whole context.
        return ctx.JobData;
    }

    public static async Task SaveChangesAsync(FoxCentralContext ctx, DbSet<Domain.JobData> dbSet)
    {
        await ctx.SaveChangesAsync();
    }

    public static IEnumerable<Func<IJobDataViewModel, Task>> BuildPostCommitActions(IStateManagerClient stateTracker)
    {
        // A single action: after the commit, the state manager is told that data was added and is
        // asked to update its state.
        return new List<Func<IJobDataViewModel, Task>>
        {
            async x => await stateTracker.AddData().UpdateStateAsync()
        };
    }
}
