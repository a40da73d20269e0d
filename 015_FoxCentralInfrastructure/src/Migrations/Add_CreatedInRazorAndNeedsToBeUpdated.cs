/*
 * Adds a required boolean column to the Jobs table when the migration is applied, and removes it
 * again when the migration is rolled back.
 */
using Microsoft.EntityFrameworkCore.Migrations;

namespace FoxCentral.Infrastructure.Migrations
{
#pragma warning disable S101 // Types should be named in PascalCase
    public partial class Add_CreatedInRazorAndNeedsToBeUpdated : Migration
#pragma warning restore S101 // Types should be named in PascalCase
    {
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Rows already in Jobs get true, because a non-nullable column needs a value for
            // existing data.
            migrationBuilder.AddColumn<bool>(
                name: "CreatedInRazorAndNeedsToBeUpdated",
                table: "Jobs",
                nullable: false,
                defaultValue: true);
        }

        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Dropping the column discards the stored flags; running Up again resets every row to
            // true.
            migrationBuilder.DropColumn(
                name: "CreatedInRazorAndNeedsToBeUpdated",
                table: "Jobs");
        }
    }
}
