/*
 * Layered view model contracts for job data pages. Every one carries the data id and dataset
 * title. The others add a header flag, column details with a file name, a file location, or an
 * uploaded file.
 */
using Microsoft.AspNetCore.Http;

namespace FoxCentral.Web.DataServices.Entities.JobData;

public interface IJobDataViewModel
{
    int JobDataId { get; set; }
    string DataSetTitle { get; set; }
}

public interface IJobDataHeadersModel : IJobDataViewModel
{
    bool HasHeaders { get; set; }
}

public interface IJobDataColumnOptionsViewModel : IJobDataHeadersModel, IJobDataViewModel
{
    List<ColumnInfoViewModel> ColumnInfos { get; set; }
    string FileName { get; set; }
}

public interface IJobDataSelectViewModel : IJobDataViewModel
{
    string FileLocation { get; }
}

public interface IJobDataUploadViewModel : IJobDataViewModel
{
    IFormFile DataFileUpload { get; }
}
