using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using FoxCentral.Domain;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.DataServices.Components.SelectLists.DataSet;

/// <summary>
/// Data set items show the title and submit the numeric Id, with no filtering or extra steps.
/// </summary>
public class
    DataSetSelectListServiceFactory : ISelectListServiceFactory<Domain.JobData>
{
    public SelectListService<Domain.JobData> BuildSelectListService(
        IQueryable<Domain.JobData> dataQueryable)
    {
        return new SelectListService<Domain.JobData>(
            dataQueryable                      //? queryable data sets
          , GetJobData                         //? get generic list of data sets
          , BuildSelectItemKey                 //? what should be the key/label for the the select list item
          , BuildSelectItemValue);             //! what should be the value for the select list item (must be unique)
    }

    public static Task<List<Domain.JobData>> GetJobData(
        IQueryable<Domain.JobData> jobData)
    {
        return jobData.ToListAsync();
    }

    public static string BuildSelectItemKey(Domain.JobData jobData)
    {
        return jobData.DataSetTitle;
    }

    /// <summary>
    /// The Id is the unique part; titles may repeat.
    /// </summary>
    public static string BuildSelectItemValue(Domain.JobData jobData)
    {
        return jobData.Id.ToString();
    }
}
