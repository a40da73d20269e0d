/*
 * Adds a non-nullable bit column, WasFreshInstall, to the Settings table through Entity Framework
 * Core migrations, and records the whole relational model of FoxCentralContext as it stands once
 * that column exists. Up adds the column with a default of false, so every row already in Settings
 * reads false after migrating, including the seeded row with Id 1. Down drops the column along
 * with its values. BuildTargetModel describes every entity by string name in three passes: first
 * columns, keys, indexes and tables, then foreign-key relationships, then the collection
 * navigations on the principal side. The two class attributes bind the migration to
 * FoxCentralContext and give it the identifier under which it is recorded as applied.
 */
using System;
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;

#nullable disable

#pragma warning disable CA1814 // Prefer jagged arrays over multidimensional
#pragma warning disable SA1402 // File may only contain a single type

namespace FoxCentral.Infrastructure.Migrations;

/// <inheritdoc />
[DbContext(typeof(FoxCentralContext))]
[Migration("20250527124030_AddWasFreshInstallToSettings")]
public class AddWasFreshInstallToSettings : Migration
{
    /// <inheritdoc />
    protected override void Up(MigrationBuilder migrationBuilder)
    {
        // SQL Server can only add a NOT NULL column to a table that already holds rows if it has a
        // value to fill them with, and defaultValue false supplies it. The same false is the seed
        // value for WasFreshInstall in BuildTargetModel below, so the seeded Settings row agrees
        // with the model without a separate data update. The operation builder that AddColumn
        // returns is discarded because nothing more is configured on the column.
        _ = migrationBuilder.AddColumn<bool>(
            name: "WasFreshInstall",
            table: "Settings",
            type: "bit",
            nullable: false,
            defaultValue: false);
    }

    /// <inheritdoc />
    protected override void Down(MigrationBuilder migrationBuilder)
    {
        // Reverses Up by removing the column and every WasFreshInstall value stored in it. If Up
        // runs again later, every row comes back as false, not with the values it held before the
        // drop.
        _ = migrationBuilder.DropColumn(name: "WasFreshInstall", table: "Settings");
    }

    /// <inheritdoc />
    protected override void BuildTargetModel(ModelBuilder modelBuilder)
    {
        // A maximum identifier length of 128 matches SQL Server's limit on object names, and it
        // bounds the names derived for keys, indexes and constraints. Every builder call in this
        // method returns a builder that is not used afterwards, and assigning it to the discard
        // makes that explicit.
        _ = modelBuilder.HasAnnotation("ProductVersion", "6.0.5").HasAnnotation("Relational:MaxIdentifierLength", 128);

        // Sets SQL Server identity columns as the default key-generation strategy for the model.
        // Each entity below still opts in on its own key with UseIdentityColumn. Settings does
        // not, so its Id has to be supplied explicitly.
        _ = SqlServerModelBuilderExtensions.UseIdentityColumns(modelBuilder);

        // Each access request is tied to one FoxCentralUser through UserId. The relationship
        // itself is configured in the second pass further down.
        _ = modelBuilder.Entity("FoxCentral.Domain.AccessRequest", b =>
            {
                // ValueGeneratedOnAdd means the database, not the caller, supplies Id on insert.
                // The same pattern repeats for every identity-keyed entity below.
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                // With no seed or increment arguments, UseIdentityColumn uses 1 and 1, so the
                // first row inserted gets Id 1, the next gets 2, and so on.
                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                // A string property without IsRequired maps to a nullable column, so
                // RequestMessage may be NULL. A column typed nvarchar(max) has no length limit but
                // cannot serve as an index key in SQL Server.
                _ = b.Property<string>("RequestMessage").HasColumnType("nvarchar(max)");

                _ = b.Property<int>("UserId").HasColumnType("int");

                _ = b.HasKey("Id");

                // Indexing the foreign-key column lets queries for one user's requests, and the
                // check made when a user is deleted, avoid scanning the whole table.
                _ = b.HasIndex("UserId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "AccessRequest");
            });

        // A standalone table with no relationships. Its int and bit columns are all NOT NULL
        // because their property types are value types.
        _ = modelBuilder.Entity("FoxCentral.Domain.ApplicationState", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("AuditLogRetentionPeriod").HasColumnType("int");

                // LicenseEditionId is a plain int column, and no relationship to another table is
                // configured for it in this model.
                _ = b.Property<int>("LicenseEditionId").HasColumnType("int");

                _ = b.Property<int>("StartupFlags").HasColumnType("int");

                _ = b.Property<bool>("UpdatedBotflowName").HasColumnType("bit");

                _ = b.Property<bool>("UseApplicationName").HasColumnType("bit");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "ApplicationState");
            });

        // Audit rows carry only their own text columns and no foreign keys. Deleting users, bots
        // or jobs therefore neither blocks on these rows nor changes them.
        _ = modelBuilder.Entity("FoxCentral.Domain.AuditLogEvent", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<string>("ApplicationName").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("ApplicationVersion").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Description").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("DetailOne").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("DetailTwo").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Domain").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("IpAddress").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("LicenseEdition").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("MachineName").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Name").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("OsName").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("OsVersion").HasColumnType("nvarchar(max)");

                // datetimeoffset keeps the UTC offset together with the time.
                // CertificateCache.LastSync below uses datetime2, which stores no offset.
                _ = b.Property<DateTimeOffset>("Timestamp").HasColumnType("datetimeoffset");

                // Type is stored as a plain int and has no check constraint, so the database
                // accepts any int value.
                _ = b.Property<int>("Type").HasColumnType("int");

                _ = b.Property<string>("Username").HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "AuditLogEvents");
            });

        // A one-column table apart from its key. Thumbprint is nullable and not indexed, so
        // lookups by thumbprint scan the table.
        _ = modelBuilder.Entity("FoxCentral.Domain.AutoGeneratedCertificate", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<string>("Thumbprint").HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "AutoGeneratedCertificates");
            });

        // Bot is the principal for BotActivity, BotEvent, BotJob and WorkEvent rows, all
        // configured with Restrict further down. JobInstanceBot also refers to it through an
        // optional key.
        _ = modelBuilder.Entity("FoxCentral.Domain.Bot", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                // Every bool here maps to a NOT NULL bit column, so an inserted bot always carries
                // explicit true or false flags.
                _ = b.Property<bool>("AccessRequested").HasColumnType("bit");

                _ = b.Property<string>("AddedBy").HasColumnType("nvarchar(max)");

                _ = b.Property<DateTimeOffset>("DateAdded").HasColumnType("datetimeoffset");

                _ = b.Property<bool>("Enabled").HasColumnType("bit");

                _ = b.Property<bool>("IpMismatch").HasColumnType("bit");

                _ = b.Property<string>("MachineName").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Name").HasColumnType("nvarchar(max)");

                _ = b.Property<bool>("NeedsUpgrade").HasColumnType("bit");

                _ = b.Property<bool>("ResetRequired").HasColumnType("bit");

                _ = b.Property<string>("UserName").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Version").HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "Bots");
            });

        // Holds first-seen and last-seen times for a bot. The model has no rule that FirstSeen
        // must come before LastSeen.
        _ = modelBuilder.Entity("FoxCentral.Domain.BotActivity", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("BotId").HasColumnType("int");

                _ = b.Property<DateTimeOffset>("FirstSeen").HasColumnType("datetimeoffset");

                _ = b.Property<DateTimeOffset>("LastSeen").HasColumnType("datetimeoffset");

                _ = b.HasKey("Id");

                // The unique index allows at most one activity row per BotId, and it backs the
                // one-to-one relationship configured later. Inserting a second row for the same
                // bot fails with a duplicate-key error.
                _ = b.HasIndex("BotId")
                    .IsUnique();

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "BotActivities");
            });

        // Each bot event links a Bot, a FoxEvent and a JobInstance. All three keys are required
        // and each has its own index.
        _ = modelBuilder.Entity("FoxCentral.Domain.BotEvent", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("BotEventType").HasColumnType("int");

                _ = b.Property<int>("BotId").HasColumnType("int");

                _ = b.Property<int>("FoxEventId").HasColumnType("int");

                _ = b.Property<int>("JobInstanceId").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("BotId");

                _ = b.HasIndex("FoxEventId");

                _ = b.HasIndex("JobInstanceId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "BotEvents");
            });

        // A join table with no surrogate key: its rows only pair a bot with a job.
        _ = modelBuilder.Entity("FoxCentral.Domain.BotJob", b =>
            {
                _ = b.Property<int>("BotId").HasColumnType("int");

                _ = b.Property<int>("JobId").HasColumnType("int");

                // The composite key (BotId, JobId) lets each bot-job pair appear at most once. For
                // example, adding bot 3 to job 7 twice fails the second time.
                _ = b.HasKey("BotId", "JobId");

                // BotId already leads the composite key and serves lookups by bot. This separate
                // index on JobId serves lookups by job.
                _ = b.HasIndex("JobId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "BotJob");
            });

        // Machine names attached to a job through a required JobId. No uniqueness rule applies, so
        // one job can list the same machine name more than once.
        _ = modelBuilder.Entity("FoxCentral.Domain.BotMachine", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("JobId").HasColumnType("int");

                _ = b.Property<string>("MachineName").HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = b.HasIndex("JobId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "BotMachine");
            });

        // Standalone rows holding certificate text with a type code and a sync time. Nothing here
        // constrains how many rows share one CertificateType.
        _ = modelBuilder.Entity("FoxCentral.Domain.CertificateCache", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<string>("Certificate").HasColumnType("nvarchar(max)");

                _ = b.Property<int>("CertificateType").HasColumnType("int");

                // datetime2 carries no offset, so the meaning of LastSync depends on whichever
                // time zone the writing code uses.
                _ = b.Property<DateTime>("LastSync").HasColumnType("datetime2");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "CertificateCache");
            });

        // Per-column settings for a data set, linked to JobData through JobDataId.
        _ = modelBuilder.Entity("FoxCentral.Domain.ColumnOption", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("ColumnIndex").HasColumnType("int");

                _ = b.Property<string>("ColumnName").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("DataFormat").HasColumnType("nvarchar(max)");

                _ = b.Property<int>("DataType").HasColumnType("int");

                // Because the property is an int?, the column is nullable and the link to JobData
                // is optional. A row with NULL here belongs to no data set.
                _ = b.Property<int?>("JobDataId").HasColumnType("int");

                _ = b.Property<bool>("Selected").HasColumnType("bit");

                _ = b.HasKey("Id");

                _ = b.HasIndex("JobDataId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "ColumnOption");
            });

        // Credentials is the only entity in this model with several required string columns.
        // Description, EditedBy and LastEditedDate are nullable, while CreatedDate is not.
        _ = modelBuilder.Entity("FoxCentral.Domain.Credentials", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<bool>("AllDesignersAllowed").HasColumnType("bit");

                // IsRequired makes the column NOT NULL despite the string type, so saving a
                // credential whose CreatedBy is null fails. The same applies to Name, Password and
                // Username below.
                _ = b.Property<string>("CreatedBy")
                    .IsRequired()
                    .HasColumnType("nvarchar(max)");

                _ = b.Property<DateTimeOffset>("CreatedDate").HasColumnType("datetimeoffset");

                _ = b.Property<string>("Description").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("EditedBy").HasColumnType("nvarchar(max)");

                _ = b.Property<DateTimeOffset?>("LastEditedDate").HasColumnType("datetimeoffset");

                _ = b.Property<string>("Name")
                    .IsRequired()
                    .HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Password")
                    .IsRequired()
                    .HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Username")
                    .IsRequired()
                    .HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "Credentials");
            });

        // Name and value pairs hung off one credential through a required CredentialId. No unique
        // index exists, so a credential may carry two fields with the same Name.
        _ = modelBuilder.Entity("FoxCentral.Domain.CredentialsAdditionalField", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("CredentialId").HasColumnType("int");

                _ = b.Property<string>("Name").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Value").HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = b.HasIndex("CredentialId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "CredentialsAdditionalField");
            });

        // Links credentials to users through its own identity key rather than a composite one. The
        // model therefore allows the same CredentialId and UserId pair to be stored in two rows,
        // unlike BotJob.
        _ = modelBuilder.Entity("FoxCentral.Domain.CredentialUsers", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("CredentialId").HasColumnType("int");

                _ = b.Property<int>("UserId").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("CredentialId");

                _ = b.HasIndex("UserId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "CredentialUsers");
            });

        // A File points at its bytes through a nullable ContentId, so a File row can exist with no
        // FileContent at all.
        _ = modelBuilder.Entity("FoxCentral.Domain.File", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int?>("ContentId").HasColumnType("int");

                _ = b.Property<string>("FileName").HasColumnType("nvarchar(max)");

                _ = b.Property<int>("FileType").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("ContentId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "Files");
            });

        // Both Bytes and NetworkFileLocation are nullable, so the model accepts a FileContent row
        // that has either, both or neither of them.
        _ = modelBuilder.Entity("FoxCentral.Domain.FileContent", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                // varbinary(max) holds the raw bytes in the row with no fixed size limit from the
                // model.
                _ = b.Property<byte[]>("Bytes").HasColumnType("varbinary(max)");

                _ = b.Property<string>("NetworkFileLocation").HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "FileContent");
            });

        // The user table is the principal for access requests, user events, projects and several
        // link tables.
        _ = modelBuilder.Entity("FoxCentral.Domain.FoxCentralUser", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<bool>("Enabled").HasColumnType("bit");

                _ = b.Property<string>("FirstName").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("LastName").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Prefs").HasColumnType("nvarchar(max)");

                _ = b.Property<int>("Role").HasColumnType("int");

                // nvarchar(450) rather than max because the column is indexed, and SQL Server
                // cannot index an nvarchar(max) column. At two bytes a character, 450 characters
                // is 900 bytes. The database rejects longer names instead of cutting them short.
                _ = b.Property<string>("UserName").HasColumnType("nvarchar(450)");

                _ = b.HasKey("Id");

                // The index is not unique, so the database itself does not stop two users from
                // sharing a UserName.
                _ = b.HasIndex("UserName");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "FoxCentralUsers");
            });

        // A shared event row that six tables refer to through a required FoxEventId: BotEvent,
        // JobInstanceEvent, NwcCallbackEvent, UserEvent, WorkEvent and WorkItemEvent. All of these
        // use Restrict and none has an inverse collection here, so a FoxEvent cannot be deleted
        // while any of them points at it.
        _ = modelBuilder.Entity("FoxCentral.Domain.FoxEvent", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<DateTimeOffset>("EventTime").HasColumnType("datetimeoffset");

                _ = b.Property<string>("Message").HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "FoxEvents");
            });

        // InputVariable and OutputVariable have identical column sets, with both InputVariable and
        // OutputVariable bit flags, but are stored in separate tables.
        _ = modelBuilder.Entity("FoxCentral.Domain.InputVariable", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("Culture").HasColumnType("int");

                _ = b.Property<int>("DataType").HasColumnType("int");

                _ = b.Property<string>("Description").HasColumnType("nvarchar(max)");

                _ = b.Property<bool>("InputVarRequired").HasColumnType("bit");

                _ = b.Property<bool>("InputVariable").HasColumnType("bit");

                // Required link to the owning JobInstance. The relationship is declared later with
                // no navigation property on this side.
                _ = b.Property<int>("JobInstanceId").HasColumnType("int");

                _ = b.Property<string>("JsonSerializedValue").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Name").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Notes").HasColumnType("nvarchar(max)");

                _ = b.Property<bool>("OutputVariable").HasColumnType("bit");

                _ = b.HasKey("Id");

                _ = b.HasIndex("JobInstanceId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "InputVariables");
            });

        // A Job belongs to one Project through a required key and may point at a JobData set
        // through the optional DataSetId.
        _ = modelBuilder.Entity("FoxCentral.Domain.Job", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<bool>("AllDesignersAllowed").HasColumnType("bit");

                _ = b.Property<bool>("AllParticipantsAllowed").HasColumnType("bit");

                _ = b.Property<bool>("AllowManualStart").HasColumnType("bit");

                _ = b.Property<bool>("CreatedInRazorAndNeedsToBeUpdated").HasColumnType("bit");

                // int? makes DataSetId nullable, so a job can exist without a data set.
                // DatasetFilePath is a separate, independent text column.
                _ = b.Property<int?>("DataSetId").HasColumnType("int");

                _ = b.Property<string>("DatasetFilePath").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Description").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("EditedBy").HasColumnType("nvarchar(max)");

                _ = b.Property<bool>("IsDeleted").HasColumnType("bit");

                // LastEdited is NOT NULL, unlike Credentials.LastEditedDate, so every job row must
                // carry a value here from the moment it is inserted.
                _ = b.Property<DateTimeOffset>("LastEdited").HasColumnType("datetimeoffset");

                _ = b.Property<string>("Name").HasColumnType("nvarchar(max)");

                _ = b.Property<bool>("NameUpdated").HasColumnType("bit");

                _ = b.Property<bool>("ParallelJob").HasColumnType("bit");

                _ = b.Property<int>("ProjectId").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("DataSetId");

                _ = b.HasIndex("ProjectId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "Jobs");
            });

        // Links jobs to users through its own identity key. As with CredentialUsers, nothing stops
        // a duplicate JobId and UserId pair.
        _ = modelBuilder.Entity("FoxCentral.Domain.JobBotflowUser", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("JobId").HasColumnType("int");

                _ = b.Property<int>("UserId").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("JobId");

                _ = b.HasIndex("UserId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "JobBotflowUser");
            });

        // A data set that is optionally backed by a File through DataFileId. Jobs and
        // ColumnOptions both refer to it.
        _ = modelBuilder.Entity("FoxCentral.Domain.JobData", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int?>("DataFileId").HasColumnType("int");

                _ = b.Property<string>("DataSetTitle").HasColumnType("nvarchar(max)");

                _ = b.Property<bool>("HasHeaders").HasColumnType("bit");

                _ = b.HasKey("Id");

                _ = b.HasIndex("DataFileId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "JobData");
            });

        // One run of a Job. It is the principal for variables, work items, events, callbacks and
        // bot assignments.
        _ = modelBuilder.Entity("FoxCentral.Domain.JobInstance", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<DateTimeOffset>("CreatedTimestamp").HasColumnType("datetimeoffset");

                // As a concurrency token, FailedCount's original value goes into the WHERE clause
                // of each update. If two contexts both read 3 and each saves 4, the second update
                // matches no row, and EF Core throws DbUpdateConcurrencyException instead of
                // losing the first increment. The caller then has to reload and retry.
                _ = b.Property<int>("FailedCount")
                    .IsConcurrencyToken()
                    .HasColumnType("int");

                _ = b.Property<bool>("HasDataset").HasColumnType("bit");

                _ = b.Property<bool>("IsDeleted").HasColumnType("bit");

                _ = b.Property<int>("JobId").HasColumnType("int");

                // Nullable, unlike CreatedTimestamp, so an instance may exist before this time is
                // known.
                _ = b.Property<DateTimeOffset?>("JobPublishedTimestamp").HasColumnType("datetimeoffset");

                _ = b.Property<string>("Name").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("NwcCallbackUri").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("NwcCorrelationId").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Originator").HasColumnType("nvarchar(max)");

                // Protected the same way as FailedCount. A change to either counter by another
                // writer makes a stale update of this row fail.
                _ = b.Property<int>("TerminatedCount")
                    .IsConcurrencyToken()
                    .HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("JobId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "JobInstances");
            });

        // Assigns bots to a job instance. BotId is nullable, so an assignment row can exist
        // before, or without, a bot.
        _ = modelBuilder.Entity("FoxCentral.Domain.JobInstanceBot", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int?>("BotId").HasColumnType("int");

                _ = b.Property<int>("JobInstanceId").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("BotId");

                _ = b.HasIndex("JobInstanceId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "JobInstanceBot");
            });

        // Status entries for a job instance, each tied to a required FoxEvent. Both keys are
        // indexed.
        _ = modelBuilder.Entity("FoxCentral.Domain.JobInstanceEvent", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("FoxEventId").HasColumnType("int");

                _ = b.Property<int>("JobInstanceId").HasColumnType("int");

                _ = b.Property<int>("Status").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("FoxEventId");

                _ = b.HasIndex("JobInstanceId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "JobInstanceEvents");
            });

        // Records each callback attempt for a job instance. ResponseStatusCode is stored as text
        // rather than a number, and every column other than the text ones is NOT NULL.
        _ = modelBuilder.Entity("FoxCentral.Domain.NwcCallbackEvent", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("AttemptNumber").HasColumnType("int");

                _ = b.Property<int>("FoxEventId").HasColumnType("int");

                _ = b.Property<int>("JobInstanceId").HasColumnType("int");

                _ = b.Property<string>("ResponseReasonMessage").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("ResponseStatusCode").HasColumnType("nvarchar(max)");

                _ = b.Property<bool>("UserInitiated").HasColumnType("bit");

                _ = b.Property<bool>("WasSuccessful").HasColumnType("bit");

                _ = b.HasKey("Id");

                _ = b.HasIndex("FoxEventId");

                _ = b.HasIndex("JobInstanceId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "NwcCallbackEvents");
            });

        // Same columns as InputVariable, mapped to the OutputVariables table and linked to
        // JobInstance through its own OutputVariables collection.
        _ = modelBuilder.Entity("FoxCentral.Domain.OutputVariable", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("Culture").HasColumnType("int");

                _ = b.Property<int>("DataType").HasColumnType("int");

                _ = b.Property<string>("Description").HasColumnType("nvarchar(max)");

                _ = b.Property<bool>("InputVarRequired").HasColumnType("bit");

                _ = b.Property<bool>("InputVariable").HasColumnType("bit");

                _ = b.Property<int>("JobInstanceId").HasColumnType("int");

                _ = b.Property<string>("JsonSerializedValue").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Name").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("Notes").HasColumnType("nvarchar(max)");

                _ = b.Property<bool>("OutputVariable").HasColumnType("bit");

                _ = b.HasKey("Id");

                _ = b.HasIndex("JobInstanceId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "OutputVariables");
            });

        // A Project requires a File through FileId and may name a user through the nullable
        // UserId.
        _ = modelBuilder.Entity("FoxCentral.Domain.Project", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<string>("BotflowSignature").HasColumnType("nvarchar(max)");

                _ = b.Property<int>("FileId").HasColumnType("int");

                _ = b.Property<bool>("IsDeleted").HasColumnType("bit");

                _ = b.Property<bool>("IsPublished").HasColumnType("bit");

                // Nullable, so a project that has never been published holds NULL here regardless
                // of the IsPublished flag.
                _ = b.Property<DateTimeOffset?>("LastPublished").HasColumnType("datetimeoffset");

                _ = b.Property<int?>("UserId").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("FileId");

                _ = b.HasIndex("UserId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "Projects");
            });

        // Only the primary key is indexed here, and this model configures no relationship for
        // JobInstanceId, WorkItemId or DataFileRowId. They stay plain int columns without
        // foreign-key constraints.
        _ = modelBuilder.Entity("FoxCentral.Domain.ResultData", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int?>("DataFileRowId").HasColumnType("int");

                _ = b.Property<int>("JobInstanceId").HasColumnType("int");

                _ = b.Property<string>("RowDataJson").HasColumnType("nvarchar(max)");

                _ = b.Property<int>("WorkItemId").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "ResultData");
            });

        // Schedule timing rows owned by a Job through a required JobId.
        _ = modelBuilder.Entity("FoxCentral.Domain.Schedule", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<string>("DaysOfWeek").HasColumnType("nvarchar(max)");

                // EndDate and ExactRuns are both nullable, so a schedule may have an end date, a
                // run count, neither or both. UntilType is a separate NOT NULL int.
                _ = b.Property<DateTimeOffset?>("EndDate").HasColumnType("datetimeoffset");

                _ = b.Property<int?>("ExactRuns").HasColumnType("int");

                _ = b.Property<int>("Interval").HasColumnType("int");

                _ = b.Property<int>("IntervalType").HasColumnType("int");

                _ = b.Property<bool>("IsConfigured").HasColumnType("bit");

                _ = b.Property<bool>("IsRecurring").HasColumnType("bit");

                _ = b.Property<int>("JobId").HasColumnType("int");

                _ = b.Property<DateTimeOffset?>("LastExecutionDate").HasColumnType("datetimeoffset");

                _ = b.Property<DateTimeOffset>("StartDate").HasColumnType("datetimeoffset");

                _ = b.Property<string>("TimeZoneId").HasColumnType("nvarchar(max)");

                _ = b.Property<int>("UntilType").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("JobId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "Schedules");
            });

        // Settings keeps its own Id with no value generation, unlike every other identity-keyed
        // entity here. The key must be given explicitly, which the seed below does.
        _ = modelBuilder.Entity("FoxCentral.Domain.Settings", b =>
            {
                _ = b.Property<int>("Id").HasColumnType("int");

                _ = b.Property<bool>("AllowDesignerAccessToRPAC").HasColumnType("bit");

                // The column that Up adds. Listing it here means the next migration is compared
                // against a model that already includes it.
                _ = b.Property<bool>("WasFreshInstall").HasColumnType("bit");

                _ = b.HasKey("Id");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "Settings");

                // Seeds the single row with Id 1. Because the key is fixed rather than generated,
                // the row has the same key in every database. Changing any seeded value in a later
                // model makes that later migration emit an update for this row.
                _ = b.HasData(new
                    {
                        Id = 1,
                        AllowDesignerAccessToRPAC = true,
                        WasFreshInstall = false,
                    });
            });

        // Page-level events tied to a user and a FoxEvent. LoadTime is the only bigint in the
        // model, stored from a long.
        _ = modelBuilder.Entity("FoxCentral.Domain.UserEvent", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("FoxEventId").HasColumnType("int");

                _ = b.Property<string>("HttpMethod").HasColumnType("nvarchar(max)");

                _ = b.Property<long>("LoadTime").HasColumnType("bigint");

                _ = b.Property<string>("PageUrl").HasColumnType("nvarchar(max)");

                _ = b.Property<int>("UserId").HasColumnType("int");

                _ = b.Property<string>("UserIpAddress").HasColumnType("nvarchar(max)");

                _ = b.Property<string>("UserMachineName").HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = b.HasIndex("FoxEventId");

                _ = b.HasIndex("UserId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "UserEvents");
            });

        // WorkEvent has four foreign keys, each with its own index. Only ResultDataId is nullable.
        _ = modelBuilder.Entity("FoxCentral.Domain.WorkEvent", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("BotId").HasColumnType("int");

                _ = b.Property<int>("FoxEventId").HasColumnType("int");

                _ = b.Property<int?>("ResultDataId").HasColumnType("int");

                _ = b.Property<int>("Status").HasColumnType("int");

                _ = b.Property<int>("WorkItemId").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("BotId");

                _ = b.HasIndex("FoxEventId");

                _ = b.HasIndex("ResultDataId");

                _ = b.HasIndex("WorkItemId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "WorkEvents");
            });

        // BotId and DataFileRowId are nullable ints with no relationship configured in this model.
        // Only JobInstanceId is indexed and bound by a foreign key.
        _ = modelBuilder.Entity("FoxCentral.Domain.WorkItem", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int?>("BotId").HasColumnType("int");

                _ = b.Property<int?>("DataFileRowId").HasColumnType("int");

                _ = b.Property<int>("JobInstanceId").HasColumnType("int");

                _ = b.Property<string>("RowDataJson").HasColumnType("nvarchar(max)");

                _ = b.HasKey("Id");

                _ = b.HasIndex("JobInstanceId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "WorkItems");
            });

        // WorkItemId is nullable here, so a WorkItemEvent need not belong to a work item, while
        // FoxEventId is required.
        _ = modelBuilder.Entity("FoxCentral.Domain.WorkItemEvent", b =>
            {
                _ = b.Property<int>("Id").ValueGeneratedOnAdd().HasColumnType("int");

                _ = SqlServerPropertyBuilderExtensions.UseIdentityColumn(b.Property<int>("Id"));

                _ = b.Property<int>("FoxEventId").HasColumnType("int");

                _ = b.Property<int>("Status").HasColumnType("int");

                _ = b.Property<int?>("WorkItemId").HasColumnType("int");

                _ = b.HasKey("Id");

                _ = b.HasIndex("FoxEventId");

                _ = b.HasIndex("WorkItemId");

                _ = RelationalEntityTypeBuilderExtensions.ToTable(b, "WorkItemEvents");
            });

        // The second pass attaches foreign keys to the columns declared above. Restrict means
        // deleting a principal that still has dependents fails instead of cascading. IsRequired
        // matches the NOT NULL key columns.
        _ = modelBuilder.Entity("FoxCentral.Domain.AccessRequest", b =>
            {
                // A FoxCentralUser with any access request cannot be deleted until those requests
                // are removed.
                _ = b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
                    .WithMany("AccessRequests")
                    .HasForeignKey("UserId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("User");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.BotActivity", b =>
            {
                // In a one-to-one relationship either side could hold the key, so HasForeignKey
                // names BotActivity as the dependent that owns BotId.
                _ = b.HasOne("FoxCentral.Domain.Bot", "Bot")
                    .WithOne("BotActivity")
                    .HasForeignKey("FoxCentral.Domain.BotActivity", "BotId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Bot");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.BotEvent", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.Bot", "Bot")
                    .WithMany("BotEvents")
                    .HasForeignKey("BotId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                // WithMany with no name means FoxEvent has no collection of bot events. The link
                // can only be followed from the BotEvent side.
                _ = b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                    .WithMany()
                    .HasForeignKey("FoxEventId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
                    .WithMany()
                    .HasForeignKey("JobInstanceId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Bot");

                _ = b.Navigation("FoxEvent");

                _ = b.Navigation("JobInstance");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.BotJob", b =>
            {
                // Both halves of the BotJob key are also foreign keys. Deleting a Bot or a Job
                // fails while a pairing row still names it.
                _ = b.HasOne("FoxCentral.Domain.Bot", "Bot")
                    .WithMany("Jobs")
                    .HasForeignKey("BotId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.HasOne("FoxCentral.Domain.Job", "Job")
                    .WithMany("Bots")
                    .HasForeignKey("JobId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Bot");

                _ = b.Navigation("Job");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.BotMachine", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.Job", "Job")
                    .WithMany("BotMachines")
                    .HasForeignKey("JobId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Job");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.ColumnOption", b =>
            {
                // Restrict on an optional relationship: the key may be NULL, but a JobData row
                // still cannot be deleted while ColumnOptions point at it.
                _ = b.HasOne("FoxCentral.Domain.JobData", "JobData")
                    .WithMany("ColumnOptions")
                    .HasForeignKey("JobDataId")
                    .OnDelete(DeleteBehavior.Restrict);

                _ = b.Navigation("JobData");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.CredentialsAdditionalField", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.Credentials", "Credential")
                    .WithMany("AdditionalFields")
                    .HasForeignKey("CredentialId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Credential");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.CredentialUsers", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.Credentials", "Credential")
                    .WithMany()
                    .HasForeignKey("CredentialId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
                    .WithMany()
                    .HasForeignKey("UserId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Credential");

                _ = b.Navigation("User");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.File", b =>
            {
                // No OnDelete and no IsRequired, so this optional link uses EF Core's default for
                // optional relationships. Tracked Files get ContentId set to NULL when their
                // content is deleted, and the database constraint takes no cascading action.
                _ = b.HasOne("FoxCentral.Domain.FileContent", "Content")
                    .WithMany()
                    .HasForeignKey("ContentId");

                _ = b.Navigation("Content");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.InputVariable", b =>
            {
                // A null navigation name means InputVariable has no reference property back to its
                // JobInstance. It is reached only through JobInstance.InputVariables.
                _ = b.HasOne("FoxCentral.Domain.JobInstance", null)
                    .WithMany("InputVariables")
                    .HasForeignKey("JobInstanceId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.Job", b =>
            {
                // Optional link from a Job to its data set, with the default delete behaviour for
                // optional relationships.
                _ = b.HasOne("FoxCentral.Domain.JobData", "Data")
                    .WithMany("Jobs")
                    .HasForeignKey("DataSetId");

                // A Project cannot be deleted while any Job still references it.
                _ = b.HasOne("FoxCentral.Domain.Project", "Project")
                    .WithMany("Jobs")
                    .HasForeignKey("ProjectId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Data");

                _ = b.Navigation("Project");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.JobBotflowUser", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.Job", "Job")
                    .WithMany("JobBotflowUsers")
                    .HasForeignKey("JobId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
                    .WithMany()
                    .HasForeignKey("UserId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Job");

                _ = b.Navigation("User");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.JobData", b =>
            {
                // A JobData may point at a File, and the File has no collection back to it.
                _ = b.HasOne("FoxCentral.Domain.File", "DataFile")
                    .WithMany()
                    .HasForeignKey("DataFileId");

                _ = b.Navigation("DataFile");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.JobInstance", b =>
            {
                // Instances is Job's collection of runs. Restrict means a Job with runs cannot be
                // deleted.
                _ = b.HasOne("FoxCentral.Domain.Job", "Job")
                    .WithMany("Instances")
                    .HasForeignKey("JobId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Job");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.JobInstanceBot", b =>
            {
                // Optional link to the bot, with the default delete behaviour for optional
                // relationships and no inverse collection on Bot.
                _ = b.HasOne("FoxCentral.Domain.Bot", "Bot")
                    .WithMany()
                    .HasForeignKey("BotId");

                _ = b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
                    .WithMany("JobInstanceBots")
                    .HasForeignKey("JobInstanceId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Bot");

                _ = b.Navigation("JobInstance");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.JobInstanceEvent", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                    .WithMany()
                    .HasForeignKey("FoxEventId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
                    .WithMany("JobInstanceEvents")
                    .HasForeignKey("JobInstanceId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("FoxEvent");

                _ = b.Navigation("JobInstance");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.NwcCallbackEvent", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                    .WithMany()
                    .HasForeignKey("FoxEventId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
                    .WithMany("NwcCallbackEvents")
                    .HasForeignKey("JobInstanceId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("FoxEvent");

                _ = b.Navigation("JobInstance");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.OutputVariable", b =>
            {
                // Same shape as the InputVariable link, with no reference property on the
                // dependent.
                _ = b.HasOne("FoxCentral.Domain.JobInstance", null)
                    .WithMany("OutputVariables")
                    .HasForeignKey("JobInstanceId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.Project", b =>
            {
                // A File referenced by any Project cannot be deleted.
                _ = b.HasOne("FoxCentral.Domain.File", "File")
                    .WithMany("Projects")
                    .HasForeignKey("FileId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                // Optional owner link matching the nullable UserId column.
                _ = b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
                    .WithMany()
                    .HasForeignKey("UserId");

                _ = b.Navigation("File");

                _ = b.Navigation("User");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.Schedule", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.Job", "Job")
                    .WithMany("Schedules")
                    .HasForeignKey("JobId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Job");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.UserEvent", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                    .WithMany()
                    .HasForeignKey("FoxEventId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
                    .WithMany("UserEvents")
                    .HasForeignKey("UserId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("FoxEvent");

                _ = b.Navigation("User");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.WorkEvent", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.Bot", "Bot")
                    .WithMany("WorkEvents")
                    .HasForeignKey("BotId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                    .WithMany()
                    .HasForeignKey("FoxEventId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                // ResultDataId is optional, so a work event may exist without result data.
                _ = b.HasOne("FoxCentral.Domain.ResultData", "ResultData")
                    .WithMany()
                    .HasForeignKey("ResultDataId");

                // WorkItems referenced by work events cannot be deleted, and the relationship is
                // reachable from both sides through WorkItem.WorkEvents.
                _ = b.HasOne("FoxCentral.Domain.WorkItem", "WorkItem")
                    .WithMany("WorkEvents")
                    .HasForeignKey("WorkItemId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("Bot");

                _ = b.Navigation("FoxEvent");

                _ = b.Navigation("ResultData");

                _ = b.Navigation("WorkItem");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.WorkItem", b =>
            {
                // A JobInstance cannot be deleted while any of its WorkItems remain.
                _ = b.HasOne("FoxCentral.Domain.JobInstance", "JobInstance")
                    .WithMany("WorkItems")
                    .HasForeignKey("JobInstanceId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                _ = b.Navigation("JobInstance");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.WorkItemEvent", b =>
            {
                _ = b.HasOne("FoxCentral.Domain.FoxEvent", "FoxEvent")
                    .WithMany()
                    .HasForeignKey("FoxEventId")
                    .OnDelete(DeleteBehavior.Restrict)
                    .IsRequired();

                // Optional, with no inverse collection. WorkItem.WorkEvents covers only WorkEvent
                // rows, not these.
                _ = b.HasOne("FoxCentral.Domain.WorkItem", "WorkItem")
                    .WithMany()
                    .HasForeignKey("WorkItemId");

                _ = b.Navigation("FoxEvent");

                _ = b.Navigation("WorkItem");
            });

        // The third pass names the collection and reference navigations on the principal side.
        // They complete the relationships set up in the second pass and do not create new ones.
        _ = modelBuilder.Entity("FoxCentral.Domain.Bot", b =>
            {
                // Because every relationship from Bot to BotActivity, BotEvent, BotJob and
                // WorkEvent uses Restrict, a Bot row can only be deleted after those dependents
                // are gone.
                _ = b.Navigation("BotActivity");

                _ = b.Navigation("BotEvents");

                _ = b.Navigation("Jobs");

                _ = b.Navigation("WorkEvents");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.Credentials", b =>
            {
                _ = b.Navigation("AdditionalFields");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.File", b =>
            {
                _ = b.Navigation("Projects");
            });

        // Only AccessRequests and UserEvents are collections on the user. CredentialUsers,
        // JobBotflowUser and Project refer to users with no inverse here.
        _ = modelBuilder.Entity("FoxCentral.Domain.FoxCentralUser", b =>
            {
                _ = b.Navigation("AccessRequests");

                _ = b.Navigation("UserEvents");
            });

        // Job is principal to bot machines, bot pairings, instances, user links and schedules, all
        // with Restrict, so deleting a Job requires clearing all of them first.
        _ = modelBuilder.Entity("FoxCentral.Domain.Job", b =>
            {
                _ = b.Navigation("BotMachines");

                _ = b.Navigation("Bots");

                _ = b.Navigation("Instances");

                _ = b.Navigation("JobBotflowUsers");

                _ = b.Navigation("Schedules");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.JobData", b =>
            {
                _ = b.Navigation("ColumnOptions");

                _ = b.Navigation("Jobs");
            });

        // Each of these six collections is a required, Restrict relationship, and so is BotEvent's
        // link with no collection. A JobInstance can only be deleted after all of them are
        // removed.
        _ = modelBuilder.Entity("FoxCentral.Domain.JobInstance", b =>
            {
                _ = b.Navigation("InputVariables");

                _ = b.Navigation("JobInstanceBots");

                _ = b.Navigation("JobInstanceEvents");

                _ = b.Navigation("NwcCallbackEvents");

                _ = b.Navigation("OutputVariables");

                _ = b.Navigation("WorkItems");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.Project", b =>
            {
                _ = b.Navigation("Jobs");
            });

        _ = modelBuilder.Entity("FoxCentral.Domain.WorkItem", b =>
            {
                _ = b.Navigation("WorkEvents");
            });
    }
}
