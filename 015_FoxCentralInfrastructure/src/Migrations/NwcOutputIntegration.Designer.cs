using System;
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Metadata;
using Microsoft.EntityFrameworkCore.Migrations;

namespace FoxCentral.Infrastructure.Migrations
{
    [DbContext(typeof(FoxCentralContext))]
    [Migration("20190917140945_NwcOutputIntegration")]
    partial class NwcOutputIntegration
    {
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
#pragma warning disable 612, 618
            modelBuilder
                .HasAnnotation("ProductVersion", "2.2.6-servicing-10079")
                .HasAnnotation("Relational:MaxIdentifierLength", 128)
                .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

            modelBuilder.Entity("FoxCentral.Domain.AccessRequest", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<string>("RequestMessage");

                    b.Property<int>("UserId");

                    b.HasKey("Id");

                    b.HasIndex("UserId");

                    b.ToTable("AccessRequest");
                });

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

                    b.HasIndex("BotId")
                        .IsUnique();

                    b.ToTable("BotActivities");
                });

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

                    b.HasKey("BotId", "JobId");

                    b.HasIndex("JobId");

                    b.ToTable("BotJob");
                });

            modelBuilder.Entity("FoxCentral.Domain.CVariable", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int>("Culture");

                    b.Property<int>("DataType");

                    b.Property<string>("Description");

                    b.Property<bool>("InputVariable");

                    b.Property<int?>("JobInstanceId");

                    b.Property<int?>("JobInstanceId1");

                    b.Property<string>("JsonSerializedValue");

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

                    b.HasIndex("UserName");

                    b.ToTable("FoxCentralUsers");
                });

            modelBuilder.Entity("FoxCentral.Domain.FoxEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<DateTimeOffset>("EventTime");

                    b.HasKey("Id");

                    b.ToTable("FoxEvents");
                });

            modelBuilder.Entity("FoxCentral.Domain.Job", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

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

                    b.Property<DateTimeOffset>("CreatedTimestamp");

                    b.Property<int>("JobId");

                    b.Property<string>("NwcCallbackUri");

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

                    b.Property<int?>("WorkItemId");

                    b.HasKey("Id");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("WorkItemId");

                    b.ToTable("WorkItemEvents");
                });

            modelBuilder.Entity("FoxCentral.Domain.AccessRequest", b =>
                {
                    b.HasOne("FoxCentral.Domain.FoxCentralUser", "User")
                        .WithMany("AccessRequests")
                        .HasForeignKey("UserId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Domain.BotActivity", b =>
                {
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

                    b.HasOne("FoxCentral.Domain.WorkItem", "WorkItem")
                        .WithMany()
                        .HasForeignKey("WorkItemId");
                });
#pragma warning restore 612, 618
        }
    }
}
