/*
 * An Entity Framework Core migration for FoxCentralContext that makes UserName optional in the
 * FoxCentralUsers table and adds a required integer Role column there. Up applies both changes and
 * Down reverses them in the opposite order. BuildTargetModel describes the whole model as it
 * stands once Up has run. EF Core compares that description with the next migration's model to
 * work out what changed. The model is built in two passes: first every entity type with its
 * columns, key, indexes and table, then, in separate Entity calls on the same type names, the
 * foreign-key relationships between them.
 */
using System;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;

namespace FoxCentral.Infrastructure.Migrations
{
  /// <summary>
  /// Binds the migration to FoxCentralContext, so it is listed and applied only for that context
  /// and not for any other context in the assembly.
  /// </summary>
  [DbContext(typeof(DAL.FoxCentralContext))]
  [Migration("20191030181439_AddUserRole")]
  public class AddUserRole : Microsoft.EntityFrameworkCore.Migrations.Migration
  {
    /// <summary>
    /// Runs the two schema changes in order against the FoxCentralUsers table. Neither step reads
    /// or rewrites existing UserName values.
    /// </summary>
    protected override void Up(MigrationBuilder migrationBuilder)
    {
      // Drops the NOT NULL constraint on UserName. oldClrType and oldNullable record the previous
      // column shape so the provider can build the ALTER statement.
      migrationBuilder.AlterColumn<string>(
        "UserName",
        "FoxCentralUsers",
        nullable: true,
        oldClrType: typeof(string),
        oldNullable: false);

      // Role is NOT NULL, and the table may already hold rows. defaultValue 0 gives each existing
      // row a value, because a populated table cannot take a new non-null column that has no
      // default.
      migrationBuilder.AddColumn<int>(
        "Role",
        "FoxCentralUsers",
        nullable: false,
        defaultValue: 0);
    }

    /// <summary>
    /// Undoes Up in reverse order. Restoring NOT NULL on UserName only succeeds if no row still
    /// holds a null UserName, since SQL Server rejects the change while nulls remain.
    /// </summary>
    protected override void Down(MigrationBuilder migrationBuilder)
    {
      // Removing Role discards every stored role value. Re-running Up later sets all rows back to
      // 0.
      migrationBuilder.DropColumn(
        "Role",
        "FoxCentralUsers");

      // Mirror of the change in Up: nullable false is the restored state and oldNullable true is
      // the state being left.
      migrationBuilder.AlterColumn<string>(
        "UserName",
        "FoxCentralUsers",
        nullable: false,
        oldClrType: typeof(string),
        oldNullable: true);
    }

    /// <summary>
    /// Describes the target model through the string-keyed builder API. Entity types are named by
    /// their full type name rather than referenced as CLR types, so this description does not
    /// depend on the current domain classes.
    /// </summary>
    protected override void BuildTargetModel(ModelBuilder modelBuilder)
    {
      // Annotations apply to the whole model. Identifiers are capped at 128 characters, and
      // integer keys default to SQL Server IDENTITY columns unless an entity says otherwise.
      modelBuilder
        .HasAnnotation("ProductVersion", "2.2.6-servicing-10079")
        .HasAnnotation("Relational:MaxIdentifierLength", 128)
        .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

      // Every entity in this first pass declares its columns, primary key, indexes and table name.
      // Foreign-key relationships come later in the method, after all the types they link have
      // been declared.
      modelBuilder.Entity("FoxCentral.Domain.AccessRequest", b =>
      {
        // Id is filled in by the database on insert through IDENTITY. The same three-line pattern
        // repeats for every single-column key below, and EF reads the value back after each
        // insert.
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<string>("RequestMessage");

        b.Property<int>("UserId");

        b.HasKey("Id");

        // A plain, non-unique index on the foreign-key column, so one user can own many access
        // requests.
        b.HasIndex("UserId");

        b.ToTable("AccessRequest");
      });

      modelBuilder.Entity("FoxCentral.Domain.Bot", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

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
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("BotId");

        b.Property<System.DateTimeOffset>("FirstSeen");

        b.Property<System.DateTimeOffset>("LastSeen");

        b.HasKey("Id");

        // Making the index on BotId unique allows at most one BotActivity row per bot. This backs
        // the one-to-one relationship to Bot configured further down.
        b.HasIndex("BotId")
          .IsUnique();

        b.ToTable("BotActivities");
      });

      modelBuilder.Entity("FoxCentral.Domain.BotEvent", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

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

      // A join entity with no identity column. Its key is the pair of foreign keys, so a given bot
      // and job can be linked only once.
      modelBuilder.Entity("FoxCentral.Domain.BotJob", b =>
      {
        b.Property<int>("BotId");

        b.Property<int>("JobId");

        b.HasKey("BotId", "JobId");

        // Only JobId gets its own index. Lookups by BotId can use the composite primary key, whose
        // leading column is BotId.
        b.HasIndex("JobId");

        b.ToTable("BotJob");
      });

      modelBuilder.Entity("FoxCentral.Domain.BotMachine", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("JobId");

        b.Property<string>("MachineName");

        b.HasKey("Id");

        b.HasIndex("JobId");

        b.ToTable("BotMachine");
      });

      modelBuilder.Entity("FoxCentral.Domain.ColumnOption", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("ColumnIndex");

        b.Property<string>("ColumnName");

        b.Property<string>("DataFormat");

        b.Property<int>("DataType");

        // JobDataId is int?, so a column option may exist with no JobData. The relationship below
        // still cascades deletes when one is set.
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
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        // ContentId is optional. A File row can exist without a FileContent row, and the
        // relationship below sets no cascade on delete.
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
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        // Content is stored either as a raw byte array or as a network location string. Both are
        // nullable, and no rule here requires either one to be set.
        b.Property<byte[]>("Bytes");

        b.Property<string>("NetworkFileLocation");

        b.HasKey("Id");

        b.ToTable("FileContent");
      });

      // This entity shows the state Up produces: Role is present and UserName carries no required
      // flag.
      modelBuilder.Entity("FoxCentral.Domain.FoxCentralUser", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<bool>("Enabled");

        // Role is a plain int column. Rows that existed before Up hold 0, and nothing in this
        // model limits the range of values.
        b.Property<int>("Role");

        // A string property without IsRequired is nullable in the model, which matches the column
        // altered in Up.
        b.Property<string>("UserName");

        b.HasKey("Id");

        // The UserName index is not unique, so the schema itself allows duplicate and multiple
        // null user names.
        b.HasIndex("UserName");

        b.ToTable("FoxCentralUsers");
      });

      modelBuilder.Entity("FoxCentral.Domain.FoxEvent", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<DateTimeOffset>("EventTime");

        b.HasKey("Id");

        b.ToTable("FoxEvents");
      });

      // InputVariable and OutputVariable have identical columns, each with both boolean flags, but
      // map to separate tables and separate collections on JobInstance.
      modelBuilder.Entity("FoxCentral.Domain.InputVariable", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("Culture");

        b.Property<int>("DataType");

        b.Property<string>("Description");

        b.Property<bool>("InputVariable");

        b.Property<int>("JobInstanceId");

        b.Property<string>("JsonSerializedValue");

        b.Property<string>("Name");

        b.Property<string>("Notes");

        b.Property<bool>("OutputVariable");

        b.HasKey("Id");

        b.HasIndex("JobInstanceId");

        b.ToTable("InputVariables");
      });

      modelBuilder.Entity("FoxCentral.Domain.Job", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        // DataSetId is optional. A job may have no JobData, and the Data relationship below leaves
        // that link without cascade delete.
        b.Property<int?>("DataSetId");

        b.Property<bool>("IsDeleted");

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
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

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
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<DateTimeOffset>("CreatedTimestamp");

        b.Property<bool>("IsDeleted");

        b.Property<int>("JobId");

        b.Property<string>("NwcCallbackUri");

        b.Property<string>("NwcCorrelationId");

        b.HasKey("Id");

        b.HasIndex("JobId");

        b.ToTable("JobInstances");
      });

      modelBuilder.Entity("FoxCentral.Domain.JobInstanceEvent", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("FoxEventId");

        b.Property<int>("JobInstanceId");

        b.Property<int>("Status");

        b.HasKey("Id");

        b.HasIndex("FoxEventId");

        b.HasIndex("JobInstanceId");

        b.ToTable("JobInstanceEvents");
      });

      modelBuilder.Entity("FoxCentral.Domain.NwcCallbackEvent", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("AttemptNumber");

        b.Property<int>("FoxEventId");

        b.Property<int>("JobInstanceId");

        b.Property<string>("ResponseReasonMessage");

        b.Property<string>("ResponseStatusCode");

        b.Property<bool>("UserInitiated");

        b.Property<bool>("WasSuccessful");

        b.HasKey("Id");

        b.HasIndex("FoxEventId");

        b.HasIndex("JobInstanceId");

        b.ToTable("NwcCallbackEvents");
      });

      // Same shape as InputVariable. Only the table name and the JobInstance collection it belongs
      // to differ.
      modelBuilder.Entity("FoxCentral.Domain.OutputVariable", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("Culture");

        b.Property<int>("DataType");

        b.Property<string>("Description");

        b.Property<bool>("InputVariable");

        b.Property<int>("JobInstanceId");

        b.Property<string>("JsonSerializedValue");

        b.Property<string>("Name");

        b.Property<string>("Notes");

        b.Property<bool>("OutputVariable");

        b.HasKey("Id");

        b.HasIndex("JobInstanceId");

        b.ToTable("OutputVariables");
      });

      modelBuilder.Entity("FoxCentral.Domain.Project", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("FileId");

        b.Property<bool>("IsDeleted");

        b.Property<bool>("IsPublished");

        b.HasKey("Id");

        b.HasIndex("FileId");

        b.ToTable("Projects");
      });

      modelBuilder.Entity("FoxCentral.Domain.ProjectEvent", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int?>("FoxEventId");

        b.Property<int>("ProjectId");

        b.Property<int>("Status");

        b.Property<int>("UserId");

        b.Property<string>("UserMachineName");

        b.HasKey("Id");

        b.HasIndex("FoxEventId");

        b.HasIndex("ProjectId");

        b.HasIndex("UserId");

        b.ToTable("ProjectEvents");
      });

      modelBuilder.Entity("FoxCentral.Domain.ResultData", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        // JobInstanceId and WorkItemId on ResultData are plain integer columns. No index or
        // relationship is declared for them in this model, so the database does not check them as
        // foreign keys.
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
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        // EndDate and ExactRuns are both nullable, so a schedule can leave either limit unset.
        // Which one applies is not enforced by the schema.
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

      // Like ProjectEvent but with no ProjectId column, so these events hang only off a user and
      // an optional FoxEvent.
      modelBuilder.Entity("FoxCentral.Domain.UnsavedProjectEvent", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int?>("FoxEventId");

        b.Property<int>("UserId");

        b.Property<string>("UserMachineName");

        b.HasKey("Id");

        b.HasIndex("FoxEventId");

        b.HasIndex("UserId");

        b.ToTable("UnsavedProjectEvents");
      });

      modelBuilder.Entity("FoxCentral.Domain.UserEvent", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("FoxEventId");

        b.Property<string>("HttpMethod");

        // LoadTime is a 64-bit long, wider than the int columns used elsewhere. The model does not
        // state its unit.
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

      // WorkEvent has four foreign-key columns, each with its own index, so lookups by bot, event,
      // result or work item can each use an index.
      modelBuilder.Entity("FoxCentral.Domain.WorkEvent", b =>
      {
        b.Property<int>("Id")
          .ValueGeneratedOnAdd()
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("BotId");

        b.Property<int>("FoxEventId");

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
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        // DataFileRowId is nullable and has no index or relationship declared, unlike
        // JobInstanceId beside it.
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
          .HasAnnotation("SqlServer:ValueGenerationStrategy", Microsoft.EntityFrameworkCore.Metadata.SqlServerValueGenerationStrategy.IdentityColumn);

        b.Property<int>("FoxEventId");

        b.Property<int>("Status");

        // WorkItemId is nullable here, unlike WorkEvent's required WorkItemId, so a WorkItemEvent
        // can exist without a work item.
        b.Property<int?>("WorkItemId");

        b.HasKey("Id");

        b.HasIndex("FoxEventId");

        b.HasIndex("WorkItemId");

        b.ToTable("WorkItemEvents");
      });

      // Second pass: these Entity calls add relationships to the types declared above. Cascade
      // means deleting a user also deletes that user's access requests.
      modelBuilder.Entity("FoxCentral.Domain.AccessRequest", b =>
      {
        b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
          .WithMany("AccessRequests")
          .HasForeignKey("UserId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      modelBuilder.Entity("FoxCentral.Domain.BotActivity", b =>
      {
        // A one-to-one relationship, so HasForeignKey names the dependent type explicitly to show
        // that BotActivity holds BotId. Together with the unique index, each bot has at most one
        // activity row, and deleting the bot deletes it.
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

        // WithMany() with no name means FoxEvent has no collection back to its dependents.
        // Deleting a FoxEvent still cascades to every BotEvent that points at it.
        b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
          .WithMany()
          .HasForeignKey("FoxEventId")
          .OnDelete(DeleteBehavior.Cascade);

        b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
          .WithMany()
          .HasForeignKey("JobInstanceId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      // Both sides of the join cascade. Deleting either a bot or a job removes its BotJob link
      // rows but leaves the other side in place.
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

      modelBuilder.Entity("FoxCentral.Domain.BotMachine", b =>
      {
        b.HasOne("FoxCentral.Domain.Job", "Job")
          .WithMany("BotMachines")
          .HasForeignKey("JobId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      modelBuilder.Entity("FoxCentral.Domain.ColumnOption", b =>
      {
        b.HasOne("FoxCentral.Domain.JobData", "JobData")
          .WithMany("ColumnOptions")
          .HasForeignKey("JobDataId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      // An optional relationship with no OnDelete call uses EF Core's default for optional keys
      // instead of cascading. Deleting a FileContent does not remove the Files that point at it.
      modelBuilder.Entity("FoxCentral.Domain.File", b =>
      {
        b.HasOne("FoxCentral.Domain.FileContent", "Content")
          .WithMany()
          .HasForeignKey("ContentId");
      });

      // HasOne without a navigation name means InputVariable has no property back to its
      // JobInstance. The link exists only as the JobInstance's InputVariables collection and the
      // JobInstanceId column.
      modelBuilder.Entity("FoxCentral.Domain.InputVariable", b =>
      {
        b.HasOne("FoxCentral.Domain.JobInstance")
          .WithMany("InputVariables")
          .HasForeignKey("JobInstanceId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      modelBuilder.Entity("FoxCentral.Domain.Job", b =>
      {
        // Unlike the Project link below, this optional link to JobData does not cascade. Deleting
        // a JobData does not remove the Jobs that use it.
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

      modelBuilder.Entity("FoxCentral.Domain.NwcCallbackEvent", b =>
      {
        b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
          .WithMany()
          .HasForeignKey("FoxEventId")
          .OnDelete(DeleteBehavior.Cascade);

        b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
          .WithMany("NwcCallbackEvents")
          .HasForeignKey("JobInstanceId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      modelBuilder.Entity("FoxCentral.Domain.OutputVariable", b =>
      {
        b.HasOne("FoxCentral.Domain.JobInstance")
          .WithMany("OutputVariables")
          .HasForeignKey("JobInstanceId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      modelBuilder.Entity("FoxCentral.Domain.Project", b =>
      {
        b.HasOne("FoxCentral.Domain.File", "File")
          .WithMany("Projects")
          .HasForeignKey("FileId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      // ProjectEvent combines three link styles: an optional FoxEvent link without cascade, a
      // required Project link without a dependent-side navigation, and a cascading User link with
      // no collection on the user side.
      modelBuilder.Entity("FoxCentral.Domain.ProjectEvent", b =>
      {
        b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
          .WithMany()
          .HasForeignKey("FoxEventId");

        b.HasOne("FoxCentral.Domain.Project")
          .WithMany("ProjectEvents")
          .HasForeignKey("ProjectId")
          .OnDelete(DeleteBehavior.Cascade);

        b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
          .WithMany()
          .HasForeignKey("UserId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      modelBuilder.Entity("FoxCentral.Domain.Schedule", b =>
      {
        b.HasOne("FoxCentral.Domain.Job", "Job")
          .WithMany("Schedules")
          .HasForeignKey("JobId")
          .OnDelete(DeleteBehavior.Cascade);
      });

      modelBuilder.Entity("FoxCentral.Domain.UnsavedProjectEvent", b =>
      {
        b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
          .WithMany()
          .HasForeignKey("FoxEventId");

        b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
          .WithMany()
          .HasForeignKey("UserId")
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

        // ResultDataId is optional and does not cascade, while the other three links on WorkEvent
        // do. Deleting a ResultData row does not remove the WorkEvents that reference it.
        b.HasOne("FoxCentral.Domain.ResultData", "ResultData")
          .WithMany()
          .HasForeignKey("ResultDataId");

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

        // Optional and without an inverse collection. WorkItem's WorkEvents collection belongs to
        // WorkEvent, not to this relationship, and deleting a work item does not cascade to its
        // WorkItemEvents.
        b.HasOne("FoxCentral.Domain.WorkItem", "WorkItem")
          .WithMany()
          .HasForeignKey("WorkItemId");
      });
    }
  }
}
