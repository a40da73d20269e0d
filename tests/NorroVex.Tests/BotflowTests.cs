/*
 * Tests for the botflow API, the dataset engine and the CVar variable class, all built on one
 * botflow payload. Payload writes a project JSON holding one email account, three variables and
 * one task group whose two tasks hold three actions in all, then gzips it, base64 encodes it under
 * "Botflow" and can merge extra top-level keys beside it. DatasetEngineTests reuses that payload
 * with a dataset schema added, and each of its tests writes its own temporary CSV, which Dispose
 * deletes. CVarTests check type conversion, copying under a comma-decimal culture and comparison
 * by stored type.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using FoxCentral.Integration.Models;
using NorroVex;
using Newtonsoft.Json.Linq;
using Xunit;

namespace NorroVex.Tests
{
    public class BotflowTests
    {
        /// <summary>
        /// Keys come from CVar's own name constants, so the JSON uses the same property names CVar
        /// reads. JToken.FromObject keeps strings as JSON strings and ints as JSON numbers.
        /// </summary>
        private static JObject Variable(string name, int dataType, object value, bool input, bool output) => new JObject
        {
            [CVar.mstr_mstrVariableName] = name,
            [CVar.mstr_mvenmVariableDataType] = dataType,
            [CVar.mstr_mobjVariableValue] = JToken.FromObject(value),
            [CVar.mstr_mblnInputVariable] = input,
            [CVar.mstr_mblnOutputVariable] = output,
        };

        /// <summary>A botflow payload as RPA Central stores it: the project JSON gzipped and base64 encoded under "Botflow".</summary>
        internal static string Payload(JObject extra = null)
        {
            // The counts the metadata test expects come from here: one email account, three
            // variables (Customer is input only, Total is output only, Scratch is neither), and
            // tasks holding 2 and 1 actions, which makes 3 actions.
            var project = new JObject
            {
                ["EmailAccounts"] = new JArray(new JObject { ["Name"] = "mail" }),
                ["Variables"] = new JArray(
                    Variable("Customer", 1, "Acme", input: true, output: false),
                    Variable("Total", 2, 0, input: false, output: true),
                    Variable("Scratch", 1, "", input: false, output: false)),
                ["TaskGroups"] = new JArray(new JObject
                {
                    ["Tasks"] = new JArray(
                        new JObject { ["Actions"] = new JArray(new JObject(), new JObject()) },
                        new JObject { ["Actions"] = new JArray(new JObject()) })
                }),
            };
            var zipped = new MemoryStream();
            // The gzip stream must be disposed before the bytes are read, because disposing writes
            // the final compressed block. ToArray still works after the MemoryStream has been
            // closed with it.
            using (var gzip = new GZipStream(zipped, CompressionMode.Compress))
            {
                var bytes = Encoding.UTF8.GetBytes(project.ToString());
                gzip.Write(bytes, 0, bytes.Length);
            }
            var payload = new JObject { ["Botflow"] = Convert.ToBase64String(zipped.ToArray()) };
            // Merge adds extra's top-level properties, such as DataSetSchema, next to Botflow.
            if (extra != null) payload.Merge(extra);
            return payload.ToString();
        }

        [Fact]
        public void MetaDataCountsTheBotflowSections()
        {
            // Expected figures: 1 account, 3 variables, 2 tasks and 2 + 1 = 3 actions, as built in
            // Payload.
            var meta = new CBotflowAPI().GetBotflowMetaData(Payload());

            Assert.Equal(1, meta.EmailAccounts);
            Assert.Equal(3, meta.Variables);
            Assert.Equal(2, meta.Tasks);
            Assert.Equal(3, meta.Actions);
        }

        [Fact]
        public void VariableListsFollowTheInputAndOutputFlags()
        {
            var api = new CBotflowAPI();

            // Only Customer has the input flag. Assert.Single fails on zero or several matches,
            // and the stored value "Acme" comes back through Value().
            var input = Assert.Single(api.GetInputVariableList(Payload()));
            Assert.Equal("Customer", input.Name);
            Assert.Equal("Acme", input.Value());
            Assert.Equal("Total", Assert.Single(api.GetOutputVariableList(Payload())).Name);
            // The combined list keeps project order and leaves out Scratch, which has neither
            // flag.
            Assert.Equal(new[] { "Customer", "Total" }, api.GetInputAndOutputVariableList(Payload()).Select(v => v.Name));
        }

        [Fact]
        public void UnreadableBotflowGivesNoListAndEmptyCounts()
        {
            // Text that is not base64 cannot be decoded, and the list comes back null instead of
            // throwing. A payload with no Botflow key gives metadata with zero counts.
            Assert.Null(new CBotflowAPI().GetInputVariableList("{\"Botflow\":\"not base64\"}"));
            Assert.Equal(0, new CBotflowAPI().GetBotflowMetaData("{}").Variables);
        }
    }

    public class DatasetEngineTests : IDisposable
    {
        /// <summary>
        /// A new GUID file name for each test instance keeps parallel tests from sharing a CSV.
        /// </summary>
        private readonly string csv = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".csv");

        /// <summary>
        /// The schema has two enabled fields, Id and Name, in that order. The tests below expect
        /// Id's declared type to reject the text "x" and to be reported as CRecordDataType.Int.
        /// </summary>
        private static readonly string Payload = BotflowTests.Payload(new JObject
        {
            ["DataSetSchema"] = new JObject
            {
                ["SourceType"] = 201,
                ["FieldDefinitions"] = new JArray(
                    new JObject { ["Name"] = "Id", ["Type"] = 3, ["Length"] = 10, ["Enabled"] = true, ["Added"] = false },
                    new JObject { ["Name"] = "Name", ["Type"] = 10, ["Length"] = 20, ["Enabled"] = true, ["Added"] = false })
            }
        });

        public void Dispose() => File.Delete(csv);

        [Fact]
        public void ReadsRecordsAndMarksTheBadOne()
        {
            // A header and two data rows. The second row has "x" in Id.
            File.WriteAllText(csv, "Id,Name\n1,Alice\nx,Bob\n");
            var engine = new CDatasetEngine();
            string error = "";

            Assert.True(engine.HasDatasetSchema(Payload));
            Assert.True(engine.InitDataset(csv, Payload, ref error), error);
            // Only data rows are counted, so the header does not add to the total of 2.
            Assert.Equal(2, engine.TotalRecordCount);

            var records = engine.GetAllRecords(ref error);
            Assert.Equal(2, records.Count);
            Assert.Equal("Alice", records[0].Single(r => r.Key == "Name").Value.Value);
            Assert.Equal(CRecordDataType.Int, records[0].Single(r => r.Key == "Id").Value.Type);
            Assert.False(engine.IsBadRecord(records[0], ref error));
            // When a record is bad, error is filled with text that names the failing field, which
            // the next assertion checks.
            Assert.True(engine.IsBadRecord(records[1], ref error));
            Assert.Contains("Id", error);
        }

        [Fact]
        public void ColumnsPastTheSchemaAreReadWithTheRecord()
        {
            // Note is a third column that the schema does not declare.
            File.WriteAllText(csv, "Id,Name,Note\n1,Alice,first\n");
            var engine = new CDatasetEngine();
            string error = "";
            bool bad = false;

            Assert.True(engine.InitDataset(csv, Payload, ref error), error);
            Assert.Equal("first", engine.GetAllRecords(ref error).Single().Single(r => r.Key == "Note").Value.Value);
            // Both the bulk read and the record-by-record read carry the undeclared column.
            Assert.Equal("first", engine.GetNextRecord(ref bad, ref error).Single(r => r.Key == "Note").Value.Value);
        }

        [Fact]
        public void ValidationReportsHeaderAndTypeMismatches()
        {
            var engine = new CDatasetEngine();
            // failure is only an out value; each failing call below overwrites it.
            var failure = genmDatasetValidationFailure.Unknown;
            string error = "";

            File.WriteAllText(csv, "Id,Name\n1,Alice\n");
            Assert.True(engine.ValidateDatasetSchema(csv, Payload, ref failure, ref error, true), error);

            // The first header is Key, where the schema expects Id.
            File.WriteAllText(csv, "Key,Name\n1,Alice\n");
            Assert.False(engine.ValidateDatasetSchema(csv, Payload, ref failure, ref error));
            Assert.Equal(genmDatasetValidationFailure.ColHeaderMismatch, failure);

            // The headers match, but "x" cannot take Id's type.
            File.WriteAllText(csv, "Id,Name\nx,Alice\n");
            Assert.False(engine.ValidateDatasetSchema(csv, Payload, ref failure, ref error, true));
            Assert.Equal(genmDatasetValidationFailure.DataTypeMismatch, failure);

            // The Name column is absent altogether.
            File.WriteAllText(csv, "Id\n1\n");
            Assert.False(engine.ValidateDatasetSchema(csv, Payload, ref failure, ref error));
            Assert.Equal(genmDatasetValidationFailure.MissingColumns, failure);

            // A payload without a dataset schema fails validation.
            Assert.False(engine.ValidateDatasetSchema(csv, "{}", ref failure, ref error));
        }
    }

    public class CVarTests
    {
        [Fact]
        public void SetValueConvertsToTheVariableType()
        {
            var v = new CVar();

            // "yes" becomes true and "0" becomes false under the boolean type.
            v.SetValue("yes", CVar.genmVariableDataType.Bln);
            Assert.Equal(true, v.Value());
            v.SetValue("0", CVar.genmVariableDataType.Bln);
            Assert.Equal(false, v.Value());

            // Text that does not parse as a number gives 0 and no exception.
            v.SetValue("abc", CVar.genmVariableDataType.Lng);
            Assert.Equal(0, v.Value());
            v.SetValue("42", CVar.genmVariableDataType.Int);
            // The Int type stores a short, so the expected value is cast to match its boxed type.
            Assert.Equal((short)42, v.Value());

            // A file path value is stored with the Str type.
            v.SetValue("c:\\data.csv", CVar.genmVariableDataType.File);
            Assert.Equal(CVar.genmVariableDataType.Str, v.DataType);
        }

        [Fact]
        public void CopyKeepsADecimalUnderADecimalCommaCulture()
        {
            var culture = System.Globalization.CultureInfo.CurrentCulture;
            // de-DE uses a comma as the decimal separator. The test checks that Copy still yields
            // 1.5 under that culture.
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                var source = new CVar();
                source.SetValue("1.5", CVar.genmVariableDataType.Dbl);
                var copy = new CVar();

                Assert.True(copy.Copy(source));
                Assert.Equal(1.5, copy.Value());
            }
            finally
            {
                // Restoring the culture keeps later tests on this thread from running under de-DE.
                System.Globalization.CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void IsDifferentValueComparesAsTheStoredType()
        {
            var v = new CVar();
            v.SetValue("1.5", CVar.genmVariableDataType.Dbl);

            // "1.50" parses to the same double as 1.5, so it counts as equal even though the text
            // differs. 2 is a different value.
            Assert.False(v.IsDifferentValue("1.50"));
            Assert.True(v.IsDifferentValue(2));
        }
    }
}
