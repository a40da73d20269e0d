/*
 * Adds a nullable text column to JobInstances and to CVariable, and drops both again on rollback.
 */
using Microsoft.EntityFrameworkCore.Migrations;

namespace FoxCentral.Infrastructure.Migrations
{
    public partial class NwcOutputIntegration : Migration
    {
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Nullable, so existing rows need no default value.
            migrationBuilder.AddColumn<string>(
                name: "NwcCallbackUri",
                table: "JobInstances",
                nullable: true);

            migrationBuilder.AddColumn<string>(
                name: "JsonSerializedValue",
                table: "CVariable",
                nullable: true);
        }

        /// <summary>
        /// Dropping the columns loses any values stored in them.
        /// </summary>
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.DropColumn(
                name: "NwcCallbackUri",
                table: "JobInstances");

            migrationBuilder.DropColumn(
                name: "JsonSerializedValue",
                table: "CVariable");
        }
    }
}
