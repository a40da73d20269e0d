/*
 * Extends the JobData table with two optional references, one to Files and one to a new
 * HeaderOption table, and adds a ColumnOption table whose rows can point back at a JobData row. Up
 * runs in dependency order: first the columns, then both tables, then the indexes, then the
 * foreign keys. Down removes the same objects in reverse. Both methods assume JobData and Files
 * already exist.
 */
using Microsoft.EntityFrameworkCore.Metadata;
using Microsoft.EntityFrameworkCore.Migrations;

namespace FoxCentral.Infrastructure.Migrations
{
    public partial class JobDataColumnOptions : Migration
    {
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Both new columns are nullable, so existing JobData rows get NULL. The foreign keys
            // added at the end then accept those rows without any backfill.
            migrationBuilder.AddColumn<int>(
                name: "DataFileId",
                table: "JobData",
                nullable: true);

            migrationBuilder.AddColumn<int>(
                name: "HeaderOptionsId",
                table: "JobData",
                nullable: true);

            migrationBuilder.CreateTable(
                name: "ColumnOption",
                columns: table => new
                {
                    Id = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn),
                    JobDataId = table.Column<int>(nullable: true),
                    DataType = table.Column<int>(nullable: false),
                    Selected = table.Column<bool>(nullable: false),
                    ColumnIndex = table.Column<int>(nullable: false),
                    ColumnName = table.Column<string>(nullable: true),
                    DataFormat = table.Column<string>(nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_ColumnOption", x => x.Id);
                    // With Restrict, the database rejects deleting a JobData row that ColumnOption
                    // rows still reference, instead of deleting those rows as well.
                    table.ForeignKey(
                        name: "FK_ColumnOption_JobData_JobDataId",
                        column: x => x.JobDataId,
                        principalTable: "JobData",
                        principalColumn: "Id",
                        onDelete: ReferentialAction.Restrict);
                });

            migrationBuilder.CreateTable(
                name: "HeaderOption",
                columns: table => new
                {
                    Id = table.Column<int>(nullable: false)
                        .Annotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn),
                    HasHeaders = table.Column<bool>(nullable: false)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_HeaderOption", x => x.Id);
                });

            migrationBuilder.CreateIndex(
                name: "IX_JobData_DataFileId",
                table: "JobData",
                column: "DataFileId");

            migrationBuilder.CreateIndex(
                name: "IX_JobData_HeaderOptionsId",
                table: "JobData",
                column: "HeaderOptionsId");

            migrationBuilder.CreateIndex(
                name: "IX_ColumnOption_JobDataId",
                table: "ColumnOption",
                column: "JobDataId");

            // The foreign keys are added last because HeaderOption must already exist as the
            // principal table before JobData can reference it.
            migrationBuilder.AddForeignKey(
                name: "FK_JobData_Files_DataFileId",
                table: "JobData",
                column: "DataFileId",
                principalTable: "Files",
                principalColumn: "Id",
                onDelete: ReferentialAction.Restrict);

            migrationBuilder.AddForeignKey(
                name: "FK_JobData_HeaderOption_HeaderOptionsId",
                table: "JobData",
                column: "HeaderOptionsId",
                principalTable: "HeaderOption",
                principalColumn: "Id",
                onDelete: ReferentialAction.Restrict);
        }

        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // The JobData foreign keys are dropped first because HeaderOption cannot be dropped
            // while FK_JobData_HeaderOption_HeaderOptionsId still references it.
            migrationBuilder.DropForeignKey(
                name: "FK_JobData_Files_DataFileId",
                table: "JobData");

            migrationBuilder.DropForeignKey(
                name: "FK_JobData_HeaderOption_HeaderOptionsId",
                table: "JobData");

            // Dropping ColumnOption also removes its own foreign key to JobData, so that key needs
            // no separate DropForeignKey.
            migrationBuilder.DropTable(
                name: "ColumnOption");

            migrationBuilder.DropTable(
                name: "HeaderOption");

            // The indexes are dropped before their columns because SQL Server will not drop a
            // column that an index still uses.
            migrationBuilder.DropIndex(
                name: "IX_JobData_DataFileId",
                table: "JobData");

            migrationBuilder.DropIndex(
                name: "IX_JobData_HeaderOptionsId",
                table: "JobData");

            migrationBuilder.DropColumn(
                name: "DataFileId",
                table: "JobData");

            migrationBuilder.DropColumn(
                name: "HeaderOptionsId",
                table: "JobData");
        }
    }
}
