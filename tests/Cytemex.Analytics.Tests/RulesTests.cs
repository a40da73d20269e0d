using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Cytemex.Analytics.Services.Client.Configuration;
using Cytemex.Analytics.Services.Client.Services;
using Cytemex.Analytics.Services.Client.Strategies.LogFiles;
using Cytemex.Analytics.Services.Client.Strategies.Resilience;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Enums;
using Microsoft.Extensions.Logging.Abstractions;
using Polly;
using Xunit;

namespace Cytemex.Analytics.Tests
{
    public class RulesTests
    {
        [Fact]
        public void SasTokenValidator_counts_the_clock_skew_and_reads_both_expiry_forms()
        {
            var validator = new SasTokenValidator(new TalonConfiguration(), NullLoggerFactory.Instance);
            // This builds a container URL whose se is an ISO time, escaped because of its colons.
            string Blob(TimeSpan fromNow) => "http://127.0.0.1:10000/devstoreaccount1/talon?sv=2019-07-07&sr=c&se=" + Uri.EscapeDataString(DateTime.UtcNow.Add(fromNow).ToString("yyyy-MM-ddTHH:mm:ssZ")) + "&sp=cw";
            // The event hub form carries se as Unix seconds instead.
            string Hub(TimeSpan fromNow) => "http://127.0.0.1:5081/analytics&sig=c2ln&se=" + DateTimeOffset.UtcNow.Add(fromNow).ToUnixTimeSeconds() + "&skn=send";

            Assert.False(validator.HasSasTokenExpired(Blob(TimeSpan.FromHours(1)), SasTokenType.BlobStorage));
            // Three minutes ahead already counts as expired, so the default TalonConfiguration
            // allows a margin wider than three minutes.
            Assert.True(validator.HasSasTokenExpired(Blob(TimeSpan.FromMinutes(3)), SasTokenType.BlobStorage));
            Assert.False(validator.HasSasTokenExpired(Hub(TimeSpan.FromHours(1)), SasTokenType.EventHub));
            Assert.True(validator.HasSasTokenExpired(Hub(TimeSpan.FromMinutes(-1)), SasTokenType.EventHub));
            // A date with no time part is reported as expired, even though it lies far ahead.
            Assert.True(validator.HasSasTokenExpired("talon?se=2999-01-01", SasTokenType.BlobStorage));
            // A URL without any se expiry is not a valid token.
            Assert.False(validator.IsSasTokenValid("http://127.0.0.1:10000/devstoreaccount1/talon?sv=2019-07-07&sp=cw"));
            Assert.True(validator.IsSasTokenValid(Blob(TimeSpan.FromHours(1))));
        }

        [Fact]
        public async Task Retry_strategies_retry_throttling_and_server_errors_only()
        {
            // Each call returns the status at the index of its attempt; once the list runs out the
            // last status repeats. The result is the number of calls made. For example,
            // (TooManyRequests, OK) gives 429 and then a retry that gets 200, so 2.
            static async Task<int> Attempts(IAsyncPolicy<HttpResponseMessage> policy, params HttpStatusCode[] statuses)
            {
                var attempt = 0;
                await policy.ExecuteAsync(() => Task.FromResult(new HttpResponseMessage(statuses[Math.Min(attempt++, statuses.Length - 1)])));
                return attempt;
            }

            Assert.Equal(2, await Attempts(new HttpRetryOnceAsync().Strategy, HttpStatusCode.TooManyRequests, HttpStatusCode.OK));
            // 503 repeats on every call, and a single retry stops after 2 attempts.
            Assert.Equal(2, await Attempts(new HttpRetryOnceAsync().Strategy, HttpStatusCode.ServiceUnavailable));
            // 404 is not retried, so the OK that follows is never reached.
            Assert.Equal(1, await Attempts(new HttpRetryOnceAsync().Strategy, HttpStatusCode.NotFound, HttpStatusCode.OK));
            Assert.Equal(1, await Attempts(new HttpRetryThreeTimesAsync().Strategy, HttpStatusCode.BadRequest, HttpStatusCode.OK));
            // 500 is retried and the second attempt gets OK, so the count is 2 even though up to
            // three retries were allowed.
            Assert.Equal(2, await Attempts(new HttpRetryThreeTimesAsync().Strategy, HttpStatusCode.InternalServerError, HttpStatusCode.OK));
        }

        [Fact]
        public void BatchedNewLogFileRequiredStrategy_starts_a_file_by_size_and_age()
        {
            var clock = new Clock { UtcNow = DateTimeOffset.UtcNow };
            // GetTempFileName creates the file empty; it is then filled to 500 bytes.
            var file = new FileInfo(Path.GetTempFileName());
            File.WriteAllText(file.FullName, new string('x', 500));
            // Each call builds a fresh strategy over the given file and the shared clock, and asks
            // whether writing data needs a new file.
            bool NewFile(FileInfo current, double maxMB, string data) =>
                new BatchedNewLogFileRequiredStrategy(current, new FileSizeCalculatorService(), clock, NullLoggerFactory.Instance, maxMB, 90).IsNewLogFileRequired(data);

            // With no current file a new one is always needed.
            Assert.True(NewFile(null, 0.01, "line"));
            // The 500 bytes already written plus "line" stay under 0.01 MB, about 10 KB.
            Assert.False(NewFile(file, 0.01, "line"));
            // At 0.0001 MB the limit is about 100 bytes, which the file's 500 bytes already
            // exceed.
            Assert.True(NewFile(file, 0.0001, "line"));
            // The file is small, but 500 plus 20,000 bytes of new data would pass the 0.01 MB
            // limit.
            Assert.True(NewFile(file, 0.01, new string('y', 20000)));
            clock.UtcNow = clock.UtcNow.AddSeconds(91);
            Assert.True(NewFile(file, 0.01, "line"));
            file.Delete();
        }

        /// <summary>
        /// Only the time readings are fixed; both Delay methods still wait in real time.
        /// </summary>
        private class Clock : ISystemClockService
        {
            public DateTimeOffset UtcNow { get; set; }

            public DateTimeOffset Now => UtcNow.ToLocalTime();

            public Task Delay(TimeSpan delay, CancellationToken cancellationToken) => Task.Delay(delay, cancellationToken);

            public Task Delay(TimeSpan delay) => Task.Delay(delay);
        }
    }
}
