/*
 * Schema migration that adds a nullable integer DataFileRowId column to ResultData and a boolean
 * HasDataset column to JobInstances; Down removes both again.
 */
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore.Infrastructure;
using FoxCentral.Infrastructure.DAL;

namespace FoxCentral.Infrastructure.Migrations
{
    public partial class Add_Instance_HasDataset_And_ResultData_DataRowId : Migration
    {
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Nullable, so existing result rows need no value when the column is added.
            migrationBuilder.AddColumn<int>(
                name: "DataFileRowId",
                table: "ResultData",
                nullable: true);

            // The default of false fills the new column on every existing job instance.
            migrationBuilder.AddColumn<bool>(
                name: "HasDataset",
                table: "JobInstances",
                defaultValue: false);
        }

        /// <summary>
        /// Reverses Up; dropping the columns discards any values already stored in them.
        /// </summary>
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.DropColumn(
                name: "DataFileRowId",
                table: "ResultData");

            migrationBuilder.DropColumn(
                name: "HasDataset",
                table: "JobInstances");
        }
    }
}
