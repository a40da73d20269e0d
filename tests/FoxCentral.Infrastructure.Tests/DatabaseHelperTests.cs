/*
 * Checks DatabaseHelper's validation of the web and keys connection strings. Each Initial Catalog
 * must match its expected database name; an empty or null keys string and a malformed web string
 * each produce their own error message. ValidateSqlConnectionNoLog is also checked: it must report
 * failure on a string that does not parse.
 */
using FoxCentral.Infrastructure.Common.Helpers;
using Xunit;

namespace FoxCentral.Infrastructure.Tests;

public class DatabaseHelperTests
{
    [Fact]
    public void BothValidStrings_Pass()
    {
        var result = DatabaseHelper.ValidateConnectionStringsStatic(
            "Data Source=127.0.0.1;Initial Catalog=RPACentralWeb", "Data Source=127.0.0.1;Initial Catalog=RPACentralKeys");

        Assert.True(result.RpacWebDBConnectionSuccess);
        Assert.True(result.RpacKeysDBConnectionSuccess);
    }

    [Fact]
    public void WrongDatabaseName_AndMissingKeys_AreReported()
    {
        // An empty keys string counts as missing, while the web string fails only on its database
        // name.
        var result = DatabaseHelper.ValidateConnectionStringsStatic("Data Source=127.0.0.1;Initial Catalog=Other", "");

        Assert.False(result.RpacWebDBConnectionSuccess);
        Assert.Equal("You must define RPACentralWeb as the database name in the RPACentralWeb connection string.", result.RpacWebDBConnectionError);
        Assert.Equal("RPACentralKeys connection string is missing.", result.RpacKeysDBConnectionError);
    }

    [Fact]
    public void MalformedString_IsNotInTheCorrectFormat()
    {
        // The keys string is null here, and only the web string's format error is asserted.
        var result = DatabaseHelper.ValidateConnectionStringsStatic("not a connection string", null);

        Assert.Equal("RPACentralWeb connection string is not in the correct format.", result.RpacWebDBConnectionError);
    }

    [Fact]
    public async Task MalformedString_FailsTheConnectionCheck()
    {
        Assert.False((await DatabaseHelper.ValidateSqlConnectionNoLog("not a connection string")).Success);
    }
}
