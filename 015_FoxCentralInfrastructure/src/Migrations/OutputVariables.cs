/*
 * Reshapes the CVariable table so that a job instance can own a second set of variables. Up
 * removes three columns and adds a nullable JobInstanceId1 column with its index and a foreign key
 * to JobInstances, and Down undoes those steps in reverse order. BuildTargetModel describes the
 * whole entity model as it stands once Up has run. In that model CVariable carries two optional
 * links to JobInstance: JobInstanceId feeds the InputVariables collection and JobInstanceId1 feeds
 * OutputVariables. The schema targets SQL Server, and every single-column Id key is an identity
 * column.
 */
using System;
using Microsoft.EntityFrameworkCore.Migrations;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Metadata;
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.Migrations
{
    /// <summary>
    /// The DbContext attribute binds this migration to FoxCentralContext, so the tooling applies it
    /// only to that context's database. The leading digits of the Migration id order it among the
    /// other migrations, and that id is recorded in the migrations history table once Up succeeds.
    /// </summary>
    [DbContext(typeof(FoxCentralContext))]
    [Migration("20190916060215_OutputVariables")]
    public class OutputVariables : Migration
    {
        /// <summary>
        /// The builder calls run in the order written, so the new column must be added before the
        /// index and the foreign key that name it.
        /// </summary>
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Dropping these three columns discards their stored values in every CVariable row;
            // Down can recreate the columns but not that data.
            migrationBuilder.DropColumn(
                name: "InstantSave",
                table: "CVariable");

            migrationBuilder.DropColumn(
                name: "LinkedProject",
                table: "CVariable");

            migrationBuilder.DropColumn(
                name: "LinkedToProject",
                table: "CVariable");

            // Nullable because existing rows have no output owner, so they receive NULL instead of
            // needing a default, and any variable outside every instance's OutputVariables keeps
            // NULL here.
            migrationBuilder.AddColumn<int>(
                name: "JobInstanceId1",
                table: "CVariable",
                nullable: true);

            // Matches HasIndex("JobInstanceId1") in BuildTargetModel, so loading an instance's
            // output variables can seek on the column instead of scanning CVariable.
            migrationBuilder.CreateIndex(
                name: "IX_CVariable_JobInstanceId1",
                table: "CVariable",
                column: "JobInstanceId1");

            // Restrict is how an optional relationship with no explicit OnDelete, as declared for
            // CVariable near the end of BuildTargetModel, reaches the database. Deleting a
            // JobInstance that is still referenced through JobInstanceId1 fails in the database
            // unless those references are cleared or removed first.
            migrationBuilder.AddForeignKey(
                name: "FK_CVariable_JobInstances_JobInstanceId1",
                table: "CVariable",
                column: "JobInstanceId1",
                principalTable: "JobInstances",
                principalColumn: "Id",
                onDelete: ReferentialAction.Restrict);
        }

        /// <summary>
        /// Reverts Up in the opposite order. The foreign key is dropped first and then the index,
        /// because SQL Server will not drop a column that a constraint or index still depends on;
        /// only then is the column dropped.
        /// </summary>
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.DropForeignKey(
                name: "FK_CVariable_JobInstances_JobInstanceId1",
                table: "CVariable");

            migrationBuilder.DropIndex(
                name: "IX_CVariable_JobInstanceId1",
                table: "CVariable");

            migrationBuilder.DropColumn(
                name: "JobInstanceId1",
                table: "CVariable");

            // InstantSave and LinkedToProject come back as non-null bools, so existing rows need a
            // value and get false, while LinkedProject comes back nullable and stays NULL; the
            // values that Up dropped are not recovered.
            migrationBuilder.AddColumn<bool>(
                name: "InstantSave",
                table: "CVariable",
                nullable: false,
                defaultValue: false);

            migrationBuilder.AddColumn<string>(
                name: "LinkedProject",
                table: "CVariable",
                nullable: true);

            migrationBuilder.AddColumn<bool>(
                name: "LinkedToProject",
                table: "CVariable",
                nullable: false,
                defaultValue: false);
        }

        /// <summary>
        /// Describes the full model after this migration, not just CVariable, and names entities by
        /// string rather than by CLR type. Entity Framework Core reads this as the migration's
        /// TargetModel, so it has to stay consistent with what Up leaves in the database.
        /// </summary>
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
            // 128 is SQL Server's identifier length limit and bounds the names of keys, indexes
            // and constraints. IdentityColumn is the model-wide default, and each Id below also
            // states it explicitly.
            modelBuilder
                .HasAnnotation("ProductVersion", "2.2.6-servicing-10079")
                .HasAnnotation("Relational:MaxIdentifierLength", 128)
                .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

            // Entities are declared in two passes: first each entity's columns, key, indexes and
            // table, then, starting from the second AccessRequest block, the relationships. This
            // way every principal type already exists when a foreign key names it. The UserId
            // index here backs the cascading link to FoxCentralUser.
            modelBuilder.Entity("FoxCentral.Domain.AccessRequest", b =>
                {
                    // ValueGeneratedOnAdd together with the identity annotation means the database
                    // assigns Id on insert. An entity saved with Id 0 gets the new value read back
                    // after saving.
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<string>("RequestMessage");

                    b.Property<int>("UserId");

                    b.HasKey("Id");

                    b.HasIndex("UserId");

                    b.ToTable("AccessRequest");
                });

            // Bot has no index beyond its key; BotActivity, BotEvent, BotJob and WorkEvent point
            // at it through their own indexed BotId columns.
            modelBuilder.Entity("FoxCentral.Domain.Bot", b =>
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

            modelBuilder.Entity("FoxCentral.Domain.BotActivity", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("BotId");

                    b.Property<DateTimeOffset>("FirstSeen");

                    b.Property<DateTimeOffset>("LastSeen");

                    b.HasKey("Id");

                    // The unique BotId index turns the Bot–BotActivity link into one-to-one,
                    // because the database rejects a second activity row for the same bot.
                    b.HasIndex("BotId")
                        .IsUnique();

                    b.ToTable("BotActivities");
                });

            // BotEvent has three required foreign keys, each with its own index, and all three
            // cascade in the second pass. Deleting the bot, the FoxEvent or the JobInstance
            // therefore removes the event row.
            modelBuilder.Entity("FoxCentral.Domain.BotEvent", b =>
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

            modelBuilder.Entity("FoxCentral.Domain.BotJob", b =>
                {
                    b.Property<int>("BotId");

                    b.Property<int>("JobId");

                    // The composite key (BotId, JobId) makes BotJob a join table between bots and
                    // jobs and rejects the same pair twice. BotId leads the key, so only JobId
                    // needs a separate index for lookups from the job side.
                    b.HasKey("BotId", "JobId");

                    b.HasIndex("JobId");

                    b.ToTable("BotJob");
                });

            // After this migration CVariable no longer has InstantSave, LinkedProject or
            // LinkedToProject, and it holds both the older JobInstanceId and the new
            // JobInstanceId1.
            modelBuilder.Entity("FoxCentral.Domain.CVariable", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("Culture");

                    b.Property<int>("DataType");

                    b.Property<string>("Description");

                    b.Property<bool>("InputVariable");

                    // Each owner column may be NULL on its own, so a row can reference one
                    // instance through JobInstanceId, another or the same one through
                    // JobInstanceId1, or none at all.
                    b.Property<int?>("JobInstanceId");

                    b.Property<int?>("JobInstanceId1");

                    b.Property<string>("Name");

                    b.Property<string>("Notes");

                    b.Property<bool>("OutputVariable");

                    b.HasKey("Id");

                    b.HasIndex("JobInstanceId");

                    b.HasIndex("JobInstanceId1");

                    b.ToTable("CVariable");
                });

            modelBuilder.Entity("FoxCentral.Domain.ColumnOption", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("ColumnIndex");

                    b.Property<string>("ColumnName");

                    b.Property<string>("DataFormat");

                    b.Property<int>("DataType");

                    // JobDataId is nullable, yet its relationship cascades. Rows holding a
                    // JobDataId are deleted with their JobData, and rows with NULL belong to no
                    // data set.
                    b.Property<int?>("JobDataId");

                    b.Property<bool>("Selected");

                    b.HasKey("Id");

                    b.HasIndex("JobDataId");

                    b.ToTable("ColumnOption");
                });

            modelBuilder.Entity("FoxCentral.Domain.File", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // ContentId is optional and its relationship is declared with an empty
                    // WithMany(), so several files may share one FileContent row and a file may
                    // have no content.
                    b.Property<int?>("ContentId");

                    b.Property<string>("FileName");

                    b.Property<int>("FileType");

                    b.HasKey("Id");

                    b.HasIndex("ContentId");

                    b.ToTable("Files");
                });

            modelBuilder.Entity("FoxCentral.Domain.FileContent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // Both columns are nullable reference types, so a row can hold bytes, a
                    // network location, both, or neither.
                    b.Property<byte[]>("Bytes");

                    b.Property<string>("NetworkFileLocation");

                    b.HasKey("Id");

                    b.ToTable("FileContent");
                });

            modelBuilder.Entity("FoxCentral.Domain.FoxCentralLicense", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<string>("Key");

                    b.HasKey("Id");

                    b.ToTable("FoxCentralLicenses");
                });

            modelBuilder.Entity("FoxCentral.Domain.FoxCentralUser", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<bool>("Enabled");

                    b.Property<string>("UserName");

                    b.HasKey("Id");

                    // This UserName index is not unique, so the database itself does not stop two
                    // users from sharing a name.
                    b.HasIndex("UserName");

                    b.ToTable("FoxCentralUsers");
                });

            modelBuilder.Entity("FoxCentral.Domain.FoxEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // FoxEvent holds only a timestamp. BotEvent, JobInstanceEvent, UserEvent,
                    // WorkEvent and WorkItemEvent each reference it through a required, cascading
                    // FoxEventId, so deleting a FoxEvent removes the referring rows in all five
                    // tables.
                    b.Property<DateTimeOffset>("EventTime");

                    b.HasKey("Id");

                    b.ToTable("FoxEvents");
                });

            modelBuilder.Entity("FoxCentral.Domain.Job", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // DataSetId is the foreign key behind the Data navigation to JobData. It is
                    // nullable and has no cascade, so a job can exist without a data set.
                    b.Property<int?>("DataSetId");

                    b.Property<string>("Name");

                    b.Property<bool>("ParallelJob");

                    b.Property<int>("ProjectId");

                    b.HasKey("Id");

                    b.HasIndex("DataSetId");

                    b.HasIndex("ProjectId");

                    b.ToTable("Jobs");
                });

            modelBuilder.Entity("FoxCentral.Domain.JobData", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int?>("DataFileId");

                    b.Property<string>("DataSetTitle");

                    b.Property<bool>("HasHeaders");

                    b.HasKey("Id");

                    b.HasIndex("DataFileId");

                    b.ToTable("JobData");
                });

            modelBuilder.Entity("FoxCentral.Domain.JobInstance", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // JobInstance belongs to a Job through a required, cascading JobId. Deleting a
                    // job removes its instances and, from them, their BotEvents, JobInstanceEvents
                    // and WorkItems. The two CVariable links do not cascade, so in the database
                    // any instance still referenced by a variable blocks that delete.
                    b.Property<DateTimeOffset>("CreatedTimestamp");

                    b.Property<int>("JobId");

                    b.HasKey("Id");

                    b.HasIndex("JobId");

                    b.ToTable("JobInstances");
                });

            modelBuilder.Entity("FoxCentral.Domain.JobInstanceEvent", b =>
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

            modelBuilder.Entity("FoxCentral.Domain.Project", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("FileId");

                    b.Property<bool>("IsPublished");

                    b.HasKey("Id");

                    b.HasIndex("FileId");

                    b.ToTable("Projects");
                });

            modelBuilder.Entity("FoxCentral.Domain.ResultData", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // JobInstanceId and WorkItemId are plain required ints here. This model
                    // declares no relationship or index for them, so the database does not check
                    // that they point at existing rows.
                    b.Property<int>("JobInstanceId");

                    b.Property<string>("RowDataJson");

                    b.Property<int>("WorkItemId");

                    b.HasKey("Id");

                    b.ToTable("ResultData");
                });

            modelBuilder.Entity("FoxCentral.Domain.Schedule", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // EndDate and ExactRuns are the only nullable columns, so a schedule can leave
                    // either one empty; the schema does not tie either of them to UntilType.
                    b.Property<DateTimeOffset?>("EndDate");

                    b.Property<int?>("ExactRuns");

                    b.Property<int>("Interval");

                    b.Property<int>("IntervalType");

                    b.Property<bool>("IsRecurring");

                    b.Property<int>("JobId");

                    b.Property<DateTimeOffset>("StartDate");

                    b.Property<int>("UntilType");

                    b.HasKey("Id");

                    b.HasIndex("JobId");

                    b.ToTable("Schedules");
                });

            modelBuilder.Entity("FoxCentral.Domain.UserEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("FoxEventId");

                    b.Property<string>("HttpMethod");

                    // LoadTime is a long, so it maps to a bigint column instead of int.
                    b.Property<long>("LoadTime");

                    b.Property<string>("PageUrl");

                    b.Property<int>("UserId");

                    b.Property<string>("UserIpAddress");

                    b.Property<string>("UserMachineName");

                    b.HasKey("Id");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("UserId");

                    b.ToTable("UserEvents");
                });

            modelBuilder.Entity("FoxCentral.Domain.WorkEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("BotId");

                    b.Property<int>("FoxEventId");

                    // ResultDataId is WorkEvent's only optional link and has no cascade; the links
                    // to Bot, FoxEvent and WorkItem are required and cascade.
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

            modelBuilder.Entity("FoxCentral.Domain.WorkItem", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    // DataFileRowId is a nullable int with no relationship declared, so the
                    // database does not check its value against any table.
                    b.Property<int?>("DataFileRowId");

                    b.Property<int>("JobInstanceId");

                    b.Property<string>("RowDataJson");

                    b.HasKey("Id");

                    b.HasIndex("JobInstanceId");

                    b.ToTable("WorkItems");
                });

            modelBuilder.Entity("FoxCentral.Domain.WorkItemEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("FoxEventId");

                    b.Property<int>("Status");

                    // WorkItemId is nullable, and its relationship has neither a cascade nor an
                    // inverse collection on WorkItem. By contrast, WorkEvent's link to WorkItem
                    // cascades and appears as WorkItem.WorkEvents.
                    b.Property<int?>("WorkItemId");

                    b.HasKey("Id");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("WorkItemId");

                    b.ToTable("WorkItemEvents");
                });

            modelBuilder.Entity("FoxCentral.Domain.AccessRequest", b =>
                {
                    // HasOne names the principal type and, when given, the navigation on the
                    // dependent side. WithMany or WithOne names the collection or reference on the
                    // principal, and an empty WithMany() means the principal has no navigation
                    // back.
                    b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
                        .WithMany("AccessRequests")
                        .HasForeignKey("UserId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.BotActivity", b =>
                {
                    // Passing BotActivity to HasForeignKey makes it the side that holds the key in
                    // this one-to-one link; combined with the unique BotId index, each bot has at
                    // most one activity row.
                    b.HasOne("FoxCentral.Domain.Bot", "Bot")
                        .WithOne("BotActivity")
                        .HasForeignKey("FoxCentral.Domain.BotActivity", "BotId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.BotEvent", b =>
                {
                    b.HasOne("FoxCentral.Domain.Bot", "Bot")
                        .WithMany("BotEvents")
                        .HasForeignKey("BotId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
                        .WithMany()
                        .HasForeignKey("JobInstanceId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.BotJob", b =>
                {
                    b.HasOne("FoxCentral.Domain.Bot", "Bot")
                        .WithMany("Jobs")
                        .HasForeignKey("BotId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Domain.Job", "Job")
                        .WithMany("Bots")
                        .HasForeignKey("JobId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.CVariable", b =>
                {
                    // Neither HasOne names a navigation, so in this model CVariable has no
                    // reference back to its instance. The two relationships differ only in their
                    // foreign key column and in the collection on JobInstance: InputVariables for
                    // JobInstanceId and OutputVariables for JobInstanceId1. Because neither has an
                    // OnDelete, these are the optional links that Up turns into a Restrict foreign
                    // key.
                    b.HasOne("FoxCentral.Domain.JobInstance")
                        .WithMany("InputVariables")
                        .HasForeignKey("JobInstanceId");

                    b.HasOne("FoxCentral.Domain.JobInstance")
                        .WithMany("OutputVariables")
                        .HasForeignKey("JobInstanceId1");
                });

            modelBuilder.Entity("FoxCentral.Domain.ColumnOption", b =>
                {
                    b.HasOne("FoxCentral.Domain.JobData", "JobData")
                        .WithMany("ColumnOptions")
                        .HasForeignKey("JobDataId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.File", b =>
                {
                    b.HasOne("FoxCentral.Domain.FileContent", "Content")
                        .WithMany()
                        .HasForeignKey("ContentId");
                });

            modelBuilder.Entity("FoxCentral.Domain.Job", b =>
                {
                    // The navigation is named Data while the key column is DataSetId, so the key
                    // is named explicitly. With no OnDelete, deleting a JobData that jobs still
                    // reference does not remove those jobs.
                    b.HasOne("FoxCentral.Domain.JobData", "Data")
                        .WithMany("Jobs")
                        .HasForeignKey("DataSetId");

                    b.HasOne("FoxCentral.Domain.Project", "Project")
                        .WithMany("Jobs")
                        .HasForeignKey("ProjectId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.JobData", b =>
                {
                    b.HasOne("FoxCentral.Domain.File", "DataFile")
                        .WithMany()
                        .HasForeignKey("DataFileId");
                });

            modelBuilder.Entity("FoxCentral.Domain.JobInstance", b =>
                {
                    b.HasOne("FoxCentral.Domain.Job", "Job")
                        .WithMany("Instances")
                        .HasForeignKey("JobId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.JobInstanceEvent", b =>
                {
                    b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
                        .WithMany("JobInstanceEvents")
                        .HasForeignKey("JobInstanceId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.Project", b =>
                {
                    // Deleting a File cascades to its Projects, then to their Jobs, and from each
                    // job to its schedules and instances.
                    b.HasOne("FoxCentral.Domain.File", "File")
                        .WithMany("Projects")
                        .HasForeignKey("FileId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.Schedule", b =>
                {
                    b.HasOne("FoxCentral.Domain.Job", "Job")
                        .WithMany("Schedules")
                        .HasForeignKey("JobId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.UserEvent", b =>
                {
                    b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
                        .WithMany("UserEvents")
                        .HasForeignKey("UserId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.WorkEvent", b =>
                {
                    b.HasOne("FoxCentral.Domain.Bot", "Bot")
                        .WithMany("WorkEvents")
                        .HasForeignKey("BotId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    // Without an OnDelete this optional link does not cascade, so deleting a
                    // ResultData never removes the WorkEvent that points at it.
                    b.HasOne("FoxCentral.Domain.ResultData", "ResultData")
                        .WithMany()
                        .HasForeignKey("ResultDataId");

                    // Deleting a WorkItem removes its WorkEvents, and because WorkItems cascade
                    // from JobInstance, deleting an instance reaches those WorkEvents as well.
                    b.HasOne("FoxCentral.Domain.WorkItem", "WorkItem")
                        .WithMany("WorkEvents")
                        .HasForeignKey("WorkItemId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.WorkItem", b =>
                {
                    b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
                        .WithMany("WorkItems")
                        .HasForeignKey("JobInstanceId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.WorkItemEvent", b =>
                {
                    b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                        .WithMany()
                        .HasForeignKey("FoxEventId")
                        .OnDelete(DeleteBehavior.Cascade);

                    b.HasOne("FoxCentral.Domain.WorkItem", "WorkItem")
                        .WithMany()
                        .HasForeignKey("WorkItemId");
                });
        }
    }
}
