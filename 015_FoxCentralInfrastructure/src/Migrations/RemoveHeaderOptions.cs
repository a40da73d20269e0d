/*
 * Replaces the separate HeaderOption table, which JobData reached through a nullable
 * HeaderOptionsId key, with a non-null HasHeaders flag stored directly on JobData. It also changes
 * the ColumnOption-to-JobData foreign key so that deleting a JobData row deletes its ColumnOption
 * rows. Up moves the schema forward and Down reverses it, and each orders its steps so no
 * constraint, index or table is dropped while something still depends on it. BuildTargetModel
 * describes the whole entity model as it stands once Up has run. Neither direction copies header
 * values across: Up gives every existing JobData row false, and Down leaves every HeaderOptionsId
 * null.
 */
using System;
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Metadata;
using FoxCentral.Infrastructure.DAL;

namespace FoxCentral.Infrastructure.Migrations
{
    /// <summary>
    /// These attributes bind the migration to FoxCentralContext and give it the ID under which EF
    /// Core records it in the migrations history table; migrations are applied in the sort order of
    /// these IDs.
    /// </summary>
    [DbContext(typeof(FoxCentralContext))]
    [Migration("20190625230239_RemoveHeaderOptions")]
    public class RemoveHeaderOptions : Migration
    {
        /// <summary>
        /// Runs the forward change in dependency order: foreign keys first, then the table they
        /// point at, then the index, then the column it covers, and finally the new column and the
        /// redefined key.
        /// </summary>
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Dropped only so it can be added back at the end with cascade delete, since SQL
            // Server cannot change a foreign key's delete rule in place.
            migrationBuilder.DropForeignKey(
                name: "FK_ColumnOption_JobData_JobDataId",
                table: "ColumnOption");

            // Must come before DropTable, because SQL Server refuses to drop a table that a
            // foreign key still references.
            migrationBuilder.DropForeignKey(
                name: "FK_JobData_HeaderOption_HeaderOptionsId",
                table: "JobData");

            // Any HasHeaders values held in HeaderOption rows are discarded with the table.
            migrationBuilder.DropTable(
                name: "HeaderOption");

            // The index is removed before the column because SQL Server will not drop a column
            // that an index depends on.
            migrationBuilder.DropIndex(
                name: "IX_JobData_HeaderOptionsId",
                table: "JobData");

            // Safe to drop only now that both the foreign key and the index on it are gone.
            migrationBuilder.DropColumn(
                name: "HeaderOptionsId",
                table: "JobData");

            // A non-null column added to a populated table needs a default to fill existing rows,
            // so each current JobData row reads false, even one that pointed at a HeaderOption
            // whose HasHeaders was true.
            migrationBuilder.AddColumn<bool>(
                name: "HasHeaders",
                table: "JobData",
                nullable: false,
                defaultValue: false);

            // With cascade, deleting JobData row 5 deletes every ColumnOption with JobDataId 5;
            // rows whose JobDataId is null are untouched. This matches the Cascade behaviour
            // recorded for this relationship in BuildTargetModel.
            migrationBuilder.AddForeignKey(
                name: "FK_ColumnOption_JobData_JobDataId",
                table: "ColumnOption",
                column: "JobDataId",
                principalTable: "JobData",
                principalColumn: "Id",
                onDelete: ReferentialAction.Cascade);
        }

        /// <summary>
        /// Reverses Up in the opposite order, so each object is recreated before anything that
        /// references it.
        /// </summary>
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            // Dropped so it can be re-added with Restrict, the delete rule this key had before Up.
            migrationBuilder.DropForeignKey(
                name: "FK_ColumnOption_JobData_JobDataId",
                table: "ColumnOption");

            // Every HasHeaders value is lost here; nothing writes it back into HeaderOption.
            migrationBuilder.DropColumn(
                name: "HasHeaders",
                table: "JobData");

            // Nullable so it can be added to a populated table without a default; every existing
            // row ends with null, linked to no HeaderOption.
            migrationBuilder.AddColumn<int>(
                name: "HeaderOptionsId",
                table: "JobData",
                nullable: true);

            // Recreated empty, with an identity Id and a required HasHeaders flag.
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
                    // The primary key must exist before the foreign key added last in this method
                    // can reference HeaderOption.Id.
                    table.PrimaryKey("PK_HeaderOption", x => x.Id);
                });

            // Restores the index on the recreated foreign key column.
            migrationBuilder.CreateIndex(
                name: "IX_JobData_HeaderOptionsId",
                table: "JobData",
                column: "HeaderOptionsId");

            // With Restrict, the database rejects deleting a JobData row that still has
            // ColumnOption rows pointing at it.
            migrationBuilder.AddForeignKey(
                name: "FK_ColumnOption_JobData_JobDataId",
                table: "ColumnOption",
                column: "JobDataId",
                principalTable: "JobData",
                principalColumn: "Id",
                onDelete: ReferentialAction.Restrict);

            // Added last because it needs both the HeaderOption table and the HeaderOptionsId
            // column; the null values left in every row satisfy it.
            migrationBuilder.AddForeignKey(
                name: "FK_JobData_HeaderOption_HeaderOptionsId",
                table: "JobData",
                column: "HeaderOptionsId",
                principalTable: "HeaderOption",
                principalColumn: "Id",
                onDelete: ReferentialAction.Restrict);
        }

        /// <summary>
        /// Declares every entity, its columns, keys and indexes, then in a second pass every
        /// relationship, naming entity types by string.
        /// </summary>
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
            // 128 is SQL Server's limit on identifier length, and identity columns are the default
            // way integer keys get their values.
            modelBuilder
                .HasAnnotation("ProductVersion", "2.2.4-servicing-10062")
                .HasAnnotation("Relational:MaxIdentifierLength", 128)
                .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

            // Entities are declared first; all relationships are configured in the second block
            // further down, after every type they name has been registered.
            modelBuilder.Entity("FoxCentral.Storage.AccessRequest", b =>
                {
                    // Each entity's Id follows this same pattern: an int primary key filled by a
                    // SQL Server identity column on insert.
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<string>("RequestMessage");

                    // A non-nullable int, so the relationship to FoxCentralUser configured below
                    // is required.
                    b.Property<int>("UserId");

                    b.HasKey("Id");

                    // Foreign key columns throughout the model get an index like this one to speed
                    // up joins and cascading deletes.
                    b.HasIndex("UserId");

                    b.ToTable("AccessRequest");
                });

            // ToTable gives each entity its table name; some are pluralised ("Bots") and some are
            // not ("BotJob").
            modelBuilder.Entity("FoxCentral.Storage.Bot", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<bool>("Enabled");

                    b.Property<string>("MachineName");

                    b.Property<string>("UserName");

                    b.HasKey("Id");

                    b.ToTable("Bots");
                });

            // Holds the activity record for a bot.
            modelBuilder.Entity("FoxCentral.Storage.BotActivity", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("BotId");

                    b.Property<DateTimeOffset>("FirstSeen");

                    b.Property<DateTimeOffset>("LastSeen");

                    b.HasKey("Id");

                    // The unique index allows at most one BotActivity row per BotId, which makes
                    // the relationship with Bot one-to-one; a second row for bot 4 would fail on
                    // insert.
                    b.HasIndex("BotId")
                        .IsUnique();

                    b.ToTable("BotActivities");
                });

            // Links a bot, an event record and a job instance, each through a required and
            // separately indexed key.
            modelBuilder.Entity("FoxCentral.Storage.BotEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("BotEventType");

                    b.Property<int>("BotId");

                    b.Property<int>("FoxEventId");

                    b.Property<int>("JobInstanceId");

                    b.HasKey("Id");

                    b.HasIndex("BotId");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("JobInstanceId");

                    b.ToTable("BotEvents");
                });

            // A join table with no Id of its own, pairing bots with jobs.
            modelBuilder.Entity("FoxCentral.Storage.BotJob", b =>
                {
                    b.Property<int>("BotId");

                    b.Property<int>("JobId");

                    // The composite key lets a pair such as (BotId 3, JobId 7) appear only once.
                    b.HasKey("BotId", "JobId");

                    // JobId needs its own index because the composite key's index leads with BotId
                    // and cannot serve lookups by JobId alone.
                    b.HasIndex("JobId");

                    b.ToTable("BotJob");
                });

            modelBuilder.Entity("FoxCentral.Storage.ColumnOption", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("ColumnIndex");

                    b.Property<string>("ColumnName");

                    b.Property<string>("DataFormat");

                    b.Property<int>("DataType");

                    // Nullable, so a ColumnOption can exist without belonging to any JobData.
                    b.Property<int?>("JobDataId");

                    b.Property<bool>("Selected");

                    b.HasKey("Id");

                    b.HasIndex("JobDataId");

                    b.ToTable("ColumnOption");
                });

            modelBuilder.Entity("FoxCentral.Storage.DataFileRow", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // Non-nullable, so every row must belong to a JobData.
                    b.Property<int>("JobDataId");

                    // Each row's data is held as one JSON string.
                    b.Property<string>("RowDataJson");

                    b.HasKey("Id");

                    b.HasIndex("JobDataId");

                    b.ToTable("DataFileRow");
                });

            modelBuilder.Entity("FoxCentral.Storage.File", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // Nullable, so a File may have no content record.
                    b.Property<int?>("ContentId");

                    b.Property<string>("FileName");

                    b.Property<int>("FileType");

                    b.HasKey("Id");

                    b.HasIndex("ContentId");

                    b.ToTable("Files");
                });

            modelBuilder.Entity("FoxCentral.Storage.FileContent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // The content is either these bytes, a network location, or both; the model
                    // lets both be null.
                    b.Property<byte[]>("Bytes");

                    b.Property<string>("NetworkFileLocation");

                    b.HasKey("Id");

                    b.ToTable("FileContent");
                });

            modelBuilder.Entity("FoxCentral.Storage.FoxCentralLicense", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // The only data column besides Id; it is not indexed.
                    b.Property<string>("Key");

                    b.HasKey("Id");

                    b.ToTable("FoxCentralLicenses");
                });

            modelBuilder.Entity("FoxCentral.Storage.FoxCentralUser", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<bool>("Enabled");

                    b.Property<string>("UserName");

                    b.HasKey("Id");

                    // Indexed for lookups, but not unique, so the database itself allows two users
                    // with the same name.
                    b.HasIndex("UserName");

                    b.ToTable("FoxCentralUsers");
                });

            // A timestamp record that the event tables below point at through FoxEventId.
            modelBuilder.Entity("FoxCentral.Storage.FoxEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<DateTimeOffset>("EventTime");

                    b.HasKey("Id");

                    b.ToTable("FoxEvents");
                });

            modelBuilder.Entity("FoxCentral.Storage.Job", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // Nullable key to JobData; the name does not follow the Data navigation's
                    // naming convention, so the relationship below names it explicitly.
                    b.Property<int?>("DataSetId");

                    b.Property<string>("Name");

                    b.Property<bool>("ParallelJob");

                    b.Property<int>("ProjectId");

                    b.HasKey("Id");

                    b.HasIndex("DataSetId");

                    b.HasIndex("ProjectId");

                    b.ToTable("Jobs");
                });

            modelBuilder.Entity("FoxCentral.Storage.JobData", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int?>("DataFileId");

                    b.Property<string>("DataSetTitle");

                    // The column Up adds; HeaderOptionsId no longer appears in this entity.
                    b.Property<bool>("HasHeaders");

                    b.HasKey("Id");

                    b.HasIndex("DataFileId");

                    b.ToTable("JobData");
                });

            modelBuilder.Entity("FoxCentral.Storage.JobInstance", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // Stored with its offset, like every timestamp in this model.
                    b.Property<DateTimeOffset>("CreatedTimestamp");

                    b.Property<int>("JobId");

                    b.HasKey("Id");

                    b.HasIndex("JobId");

                    b.ToTable("JobInstances");
                });

            // Ties a job instance to an event record and an int status.
            modelBuilder.Entity("FoxCentral.Storage.JobInstanceEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("FoxEventId");

                    b.Property<int>("JobInstanceId");

                    b.Property<int>("Status");

                    b.HasKey("Id");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("JobInstanceId");

                    b.ToTable("JobInstanceEvents");
                });

            modelBuilder.Entity("FoxCentral.Storage.Project", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // Required, so every project must reference a File.
                    b.Property<int>("FileId");

                    b.HasKey("Id");

                    b.HasIndex("FileId");

                    b.ToTable("Projects");
                });

            modelBuilder.Entity("FoxCentral.Storage.ResultData", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // Nullable, so a result may exist outside any job instance.
                    b.Property<int?>("JobInstanceId");

                    b.Property<string>("RowDataJson");

                    // No relationship is configured for this column, so it is a plain int with no
                    // foreign key constraint or index.
                    b.Property<int>("WorkItemId");

                    b.HasKey("Id");

                    b.HasIndex("JobInstanceId");

                    b.ToTable("ResultData");
                });

            modelBuilder.Entity("FoxCentral.Storage.Schedule", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // Stored as plain text; the database does not check its format.
                    b.Property<string>("CronExpression");

                    // Non-nullable, so every schedule must carry both a start and an end.
                    b.Property<DateTimeOffset>("EndDate");

                    b.Property<int>("JobId");

                    b.Property<DateTimeOffset>("StartDate");

                    b.HasKey("Id");

                    b.HasIndex("JobId");

                    b.ToTable("Schedules");
                });

            modelBuilder.Entity("FoxCentral.Storage.UserEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("FoxEventId");

                    b.Property<string>("HttpMethod");

                    // A long, so it maps to a bigint column.
                    b.Property<long>("LoadTime");

                    b.Property<string>("PageUrl");

                    b.Property<int>("UserId");

                    b.Property<string>("UserIpAddress");

                    b.HasKey("Id");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("UserId");

                    b.ToTable("UserEvents");
                });

            // Records a bot's status change on a work item, optionally tied to a result; each of
            // its four keys gets an index.
            modelBuilder.Entity("FoxCentral.Storage.WorkEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("BotId");

                    b.Property<int>("FoxEventId");

                    // The only optional key on this entity.
                    b.Property<int?>("ResultDataId");

                    b.Property<int>("Status");

                    b.Property<int>("WorkItemId");

                    b.HasKey("Id");

                    b.HasIndex("BotId");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("ResultDataId");

                    b.HasIndex("WorkItemId");

                    b.ToTable("WorkEvents");
                });

            modelBuilder.Entity("FoxCentral.Storage.WorkItem", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // Nullable, so a work item need not come from a data file row.
                    b.Property<int?>("DataFileRowId");

                    b.Property<int>("JobInstanceId");

                    b.HasKey("Id");

                    b.HasIndex("DataFileRowId");

                    b.HasIndex("JobInstanceId");

                    b.ToTable("WorkItems");
                });

            modelBuilder.Entity("FoxCentral.Storage.WorkItemEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("FoxEventId");

                    b.Property<int>("Status");

                    // Nullable, unlike the WorkItemId on WorkEvent.
                    b.Property<int?>("WorkItemId");

                    b.HasKey("Id");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("WorkItemId");

                    b.ToTable("WorkItemEvents");
                });

            // Relationship configuration starts here; each block adds navigations, foreign keys
            // and delete rules to entities declared above.
            modelBuilder.Entity("FoxCentral.Storage.AccessRequest", b =>
                {
                    // Cascade means deleting a user deletes their access requests.
                    b.HasOne("FoxCentral.Storage.FoxCentralUser", "User")
                        .WithMany("AccessRequests")
                        .HasForeignKey("UserId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.BotActivity", b =>
                {
                    // A one-to-one relationship has to name the dependent type in HasForeignKey so
                    // EF Core knows BotActivity holds the key, not Bot.
                    b.HasOne("FoxCentral.Storage.Bot", "Bot")
                        .WithOne("BotActivity")
                        .HasForeignKey("FoxCentral.Storage.BotActivity", "BotId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.BotEvent", b =>
                {
                    b.HasOne("FoxCentral.Storage.Bot", "Bot")
                        .WithMany("BotEvents")
                        .HasForeignKey("BotId")
                        .OnDelete(DeleteBehavior.Cascade);

                    // WithMany() with no argument means FoxEvent has no collection navigation back
                    // to its BotEvents.
                    b.HasOne("FoxCentral.Storage.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Storage.JobInstance", "JobInstance")
                        .WithMany()
                        .HasForeignKey("JobInstanceId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.BotJob", b =>
                {
                    // Both sides cascade, so deleting either the bot or the job removes their
                    // pairing rows.
                    b.HasOne("FoxCentral.Storage.Bot", "Bot")
                        .WithMany("Jobs")
                        .HasForeignKey("BotId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Storage.Job", "Job")
                        .WithMany("Bots")
                        .HasForeignKey("JobId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.ColumnOption", b =>
                {
                    // Cascade here is the delete rule Up applies to this key in the database.
                    b.HasOne("FoxCentral.Storage.JobData", "JobData")
                        .WithMany("ColumnOptions")
                        .HasForeignKey("JobDataId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.DataFileRow", b =>
                {
                    // Deleting a JobData also deletes its data rows.
                    b.HasOne("FoxCentral.Storage.JobData", "JobData")
                        .WithMany("DataRows")
                        .HasForeignKey("JobDataId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.File", b =>
                {
                    // No delete rule is set, so EF Core's default for an optional relationship
                    // applies rather than cascade.
                    b.HasOne("FoxCentral.Storage.FileContent", "Content")
                        .WithMany()
                        .HasForeignKey("ContentId");
                });

            modelBuilder.Entity("FoxCentral.Storage.Job", b =>
                {
                    // Optional, with no delete rule; a JobData can be shared by many jobs through
                    // DataSetId.
                    b.HasOne("FoxCentral.Storage.JobData", "Data")
                        .WithMany("Jobs")
                        .HasForeignKey("DataSetId");

                    b.HasOne("FoxCentral.Storage.Project", "Project")
                        .WithMany("Jobs")
                        .HasForeignKey("ProjectId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.JobData", b =>
                {
                    // Optional link from a JobData to the file it was loaded from.
                    b.HasOne("FoxCentral.Storage.File", "DataFile")
                        .WithMany()
                        .HasForeignKey("DataFileId");
                });

            modelBuilder.Entity("FoxCentral.Storage.JobInstance", b =>
                {
                    // Deleting a job deletes its instances, and through them their work items and
                    // instance events.
                    b.HasOne("FoxCentral.Storage.Job", "Job")
                        .WithMany("Instances")
                        .HasForeignKey("JobId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.JobInstanceEvent", b =>
                {
                    b.HasOne("FoxCentral.Storage.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Storage.JobInstance", "JobInstance")
                        .WithMany("JobInstanceEvents")
                        .HasForeignKey("JobInstanceId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.Project", b =>
                {
                    // The start of the longest cascade chain shown: deleting a File deletes its
                    // projects, their jobs, those jobs' instances, those instances' work items,
                    // and the work items' WorkEvents.
                    b.HasOne("FoxCentral.Storage.File", "File")
                        .WithMany("Projects")
                        .HasForeignKey("FileId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.ResultData", b =>
                {
                    // No navigation name is given, so ResultData has no property pointing back at
                    // its JobInstance; only JobInstance.DataResults is navigable.
                    b.HasOne("FoxCentral.Storage.JobInstance")
                        .WithMany("DataResults")
                        .HasForeignKey("JobInstanceId");
                });

            modelBuilder.Entity("FoxCentral.Storage.Schedule", b =>
                {
                    // Schedules are deleted along with their job.
                    b.HasOne("FoxCentral.Storage.Job", "Job")
                        .WithMany("Schedules")
                        .HasForeignKey("JobId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.UserEvent", b =>
                {
                    b.HasOne("FoxCentral.Storage.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    // Deleting a user deletes their recorded page events as well as their access
                    // requests.
                    b.HasOne("FoxCentral.Storage.FoxCentralUser", "User")
                        .WithMany("UserEvents")
                        .HasForeignKey("UserId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.WorkEvent", b =>
                {
                    b.HasOne("FoxCentral.Storage.Bot", "Bot")
                        .WithMany("WorkEvents")
                        .HasForeignKey("BotId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Storage.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    // Optional and without a delete rule, unlike the three required keys on this
                    // entity.
                    b.HasOne("FoxCentral.Storage.ResultData", "ResultData")
                        .WithMany()
                        .HasForeignKey("ResultDataId");

                    // Deleting a work item deletes its work events.
                    b.HasOne("FoxCentral.Storage.WorkItem", "WorkItem")
                        .WithMany("WorkEvents")
                        .HasForeignKey("WorkItemId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.WorkItem", b =>
                {
                    // Optional, so a work item survives without a source row under EF Core's
                    // default for optional relationships.
                    b.HasOne("FoxCentral.Storage.DataFileRow", "DataFileRow")
                        .WithMany("WorkItems")
                        .HasForeignKey("DataFileRowId");

                    // Required and cascading, so work items go with their job instance.
                    b.HasOne("FoxCentral.Storage.JobInstance", "JobInstance")
                        .WithMany("WorkItems")
                        .HasForeignKey("JobInstanceId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.WorkItemEvent", b =>
                {
                    b.HasOne("FoxCentral.Storage.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    // Optional, with no collection on WorkItem and no delete rule, so deleting a
                    // work item does not cascade to these events.
                    b.HasOne("FoxCentral.Storage.WorkItem", "WorkItem")
                        .WithMany()
                        .HasForeignKey("WorkItemId");
                });
#pragma warning restore 612, 618
        }
    }
}
