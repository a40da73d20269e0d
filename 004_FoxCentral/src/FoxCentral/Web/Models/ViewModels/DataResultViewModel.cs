/*
 * Pairs an id with an array of CRecord items.
 */
using FoxCentral.Integration.Models;

namespace FoxCentral.Web.Models.ViewModels
{
    public class DataResultViewModel
    {
        public int Id { get; set; }

        public CRecord[] CRecords { get; set; }
    }
}
