using System;
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Metadata;
using Microsoft.EntityFrameworkCore.Migrations;

namespace FoxCentral.Infrastructure.Migrations
{
    [DbContext(typeof(FoxCentralContext))]
    [Migration("20190625222813_JobDataColumnOptions")]
    partial class JobDataColumnOptions
    {
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
            modelBuilder
                .HasAnnotation("ProductVersion", "2.2.4-servicing-10062")
                .HasAnnotation("Relational:MaxIdentifierLength", 128)
                .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

            modelBuilder.Entity("FoxCentral.Storage.AccessRequest", b =>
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

            modelBuilder.Entity("FoxCentral.Storage.BotActivity", b =>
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

            modelBuilder.Entity("FoxCentral.Storage.BotJob", b =>
                {
                    b.Property<int>("BotId");

                    b.Property<int>("JobId");

                    b.HasKey("BotId", "JobId");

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

                    b.Property<int>("JobDataId");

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

                    b.HasIndex("UserName");

                    b.ToTable("FoxCentralUsers");
                });

            modelBuilder.Entity("FoxCentral.Storage.FoxEvent", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<DateTimeOffset>("EventTime");

                    b.HasKey("Id");

                    b.ToTable("FoxEvents");
                });

            modelBuilder.Entity("FoxCentral.Storage.HeaderOption", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<bool>("HasHeaders");

                    b.HasKey("Id");

                    b.ToTable("HeaderOption");
                });

            modelBuilder.Entity("FoxCentral.Storage.Job", b =>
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

            modelBuilder.Entity("FoxCentral.Storage.JobData", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<int?>("DataFileId");

                    b.Property<string>("DataSetTitle");

                    b.Property<int?>("HeaderOptionsId");

                    b.HasKey("Id");

                    b.HasIndex("DataFileId");

                    b.HasIndex("HeaderOptionsId");

                    b.ToTable("JobData");
                });

            modelBuilder.Entity("FoxCentral.Storage.JobInstance", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

                    b.Property<DateTimeOffset>("CreatedTimestamp");

                    b.Property<int>("JobId");

                    b.HasKey("Id");

                    b.HasIndex("JobId");

                    b.ToTable("JobInstances");
                });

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

                    b.Property<int?>("JobInstanceId");

                    b.Property<string>("RowDataJson");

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

                    b.Property<string>("CronExpression");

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

                    b.Property<long>("LoadTime");

                    b.Property<string>("PageUrl");

                    b.Property<int>("UserId");

                    b.Property<string>("UserIpAddress");

                    b.HasKey("Id");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("UserId");

                    b.ToTable("UserEvents");
                });

            modelBuilder.Entity("FoxCentral.Storage.WorkEvent", b =>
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

            modelBuilder.Entity("FoxCentral.Storage.WorkItem", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd()
                        .HasAnnotation("SqlServer:ValueGenerationStrategy", SqlServerValueGenerationStrategy.IdentityColumn);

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

                    b.Property<int?>("WorkItemId");

                    b.HasKey("Id");

                    b.HasIndex("FoxEventId");

                    b.HasIndex("WorkItemId");

                    b.ToTable("WorkItemEvents");
                });

            modelBuilder.Entity("FoxCentral.Storage.AccessRequest", b =>
                {
                    b.HasOne("FoxCentral.Storage.FoxCentralUser", "User")
                        .WithMany("AccessRequests")
                        .HasForeignKey("UserId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.BotActivity", b =>
                {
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
                    b.HasOne("FoxCentral.Storage.JobData", "JobData")
                        .WithMany("ColumnOptions")
                        .HasForeignKey("JobDataId");
                });

            modelBuilder.Entity("FoxCentral.Storage.DataFileRow", b =>
                {
                    b.HasOne("FoxCentral.Storage.JobData", "JobData")
                        .WithMany("DataRows")
                        .HasForeignKey("JobDataId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.File", b =>
                {
                    b.HasOne("FoxCentral.Storage.FileContent", "Content")
                        .WithMany()
                        .HasForeignKey("ContentId");
                });

            modelBuilder.Entity("FoxCentral.Storage.Job", b =>
                {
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
                    b.HasOne("FoxCentral.Storage.File", "DataFile")
                        .WithMany()
                        .HasForeignKey("DataFileId");

                    b.HasOne("FoxCentral.Storage.HeaderOption", "HeaderOptions")
                        .WithMany()
                        .HasForeignKey("HeaderOptionsId");
                });

            modelBuilder.Entity("FoxCentral.Storage.JobInstance", b =>
                {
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
                    b.HasOne("FoxCentral.Storage.File", "File")
                        .WithMany("Projects")
                        .HasForeignKey("FileId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.ResultData", b =>
                {
                    b.HasOne("FoxCentral.Storage.JobInstance")
                        .WithMany("DataResults")
                        .HasForeignKey("JobInstanceId");
                });

            modelBuilder.Entity("FoxCentral.Storage.Schedule", b =>
                {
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

                    b.HasOne("FoxCentral.Storage.ResultData", "ResultData")
                        .WithMany()
                        .HasForeignKey("ResultDataId");

                    b.HasOne("FoxCentral.Storage.WorkItem", "WorkItem")
                        .WithMany("WorkEvents")
                        .HasForeignKey("WorkItemId")
                        .OnDelete(DeleteBehavior.Cascade);
                });

            modelBuilder.Entity("FoxCentral.Storage.WorkItem", b =>
                {
                    b.HasOne("FoxCentral.Storage.DataFileRow", "DataFileRow")
                        .WithMany("WorkItems")
                        .HasForeignKey("DataFileRowId");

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

                    b.HasOne("FoxCentral.Storage.WorkItem", "WorkItem")
                        .WithMany()
                        .HasForeignKey("WorkItemId");
                });
#pragma warning restore 612, 618
        }
    }
}
