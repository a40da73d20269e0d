/*
 * Form model for a job data set, which is either an uploaded file or a shared file location, with
 * Choice naming which. Validate always requires a non-blank title, then checks only the source
 * that Choice selects. The errors are independent, so a blank title and a missing file are both
 * reported at once. The share branch calls FileHelper while validating, so model validation
 * reaches the file location itself.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;

using FoxCentral.Web.Constants;
using FoxCentral.Web.DataServices.Entities.JobData;
using FoxCentral.Web.Helpers;

using Microsoft.AspNetCore.Http;

namespace FoxCentral.Web.Models.ViewModels
{
    public class DataSetViewModel : IValidatableObject, IJobDataUploadViewModel, IJobDataViewModel, IJobDataSelectViewModel
    {
        public int JobDataId { get; set; }

        [Display(Name = "Data set file")]
        public IFormFile DataFileUpload { get; set; }

        [Display(Name = "File Location")]
        public string FileLocation { get; set; }

        [DisplayName("Name")]
        public string DataSetTitle { get; set; }

        public string Choice { get; set; }

        public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            string message = "";
            if (string.IsNullOrEmpty(DataSetTitle) || string.IsNullOrWhiteSpace(DataSetTitle))
            {
                yield return new ValidationResult("Data set title is required.", new[] { nameof(DataSetTitle) });
            }

            // Choice must equal an enum name exactly; any other value, including null, skips all
            // file checks, leaving only the title rule.
            if (Choice == DataSetFileOptions.Upload.ToString())
            {
                if (DataFileUpload == null)
                {
                    yield return new ValidationResult("Data file is required.", new[] { nameof(DataFileUpload) });
                }
                else if (!DataFileUpload.FileName.ToLowerInvariant().EndsWith(".csv"))
                {
                    // The extension test ignores case: "DATA.CSV" passes, while "data.csv.txt"
                    // fails.
                    yield return new ValidationResult("Please upload a .csv file.", new[] { nameof(DataFileUpload) });
                }
            }
            else if (Choice == DataSetFileOptions.Share.ToString())
            {
                if (string.IsNullOrEmpty(FileLocation) || string.IsNullOrWhiteSpace(FileLocation))
                {
                    yield return new ValidationResult("File location is required.", new[] { nameof(FileLocation) });
                }
                else if (FileHelper.GetNetworkFile(FileLocation, out message) == null)
                {
                    // A null return from GetNetworkFile counts as failure, and message carries its
                    // reason; only text containing this phrase maps to the access error, and
                    // anything else yields an error with an empty message.
                    if (message.Contains("The network path was not found."))
                    {
                        yield return new ValidationResult("Access to the file was denied.", new[] { nameof(FileLocation) });
                    }
                    else
                    {
                        yield return new ValidationResult("", new[] { nameof(FileLocation) });
                    }
                }
            }
        }
    }
}
