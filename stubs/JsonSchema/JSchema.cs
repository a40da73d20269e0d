// Stand-in for Newtonsoft.Json.Schema.JSchema: a JSON schema with the keywords RPA Central sets
// (type, title, description, format, minLength, properties, required). ToString and Json.NET
// serialization write it as a JSON schema document.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Newtonsoft.Json.Schema
{
    [JsonConverter(typeof(JSchemaJsonConverter))]
    public class JSchema
    {
        public JSchemaType? Type { get; set; }

        public string Title { get; set; }

        public string Description { get; set; }

        public string Format { get; set; }

        public long? MinimumLength { get; set; }

        public IDictionary<string, JSchema> Properties { get; } = new Dictionary<string, JSchema>();

        public IList<string> Required { get; } = new List<string>();

        public void WriteTo(JsonWriter writer)
        {
            writer.WriteStartObject();
            if (this.Type.HasValue)
            {
                writer.WritePropertyName("type");
                var names = Enum.GetValues<JSchemaType>()
                    .Where(t => t != JSchemaType.None && this.Type.Value.HasFlag(t))
                    .Select(t => t.ToString().ToLowerInvariant())
                    .ToList();
                if (names.Count == 1)
                {
                    writer.WriteValue(names[0]);
                }
                else
                {
                    writer.WriteStartArray();
                    names.ForEach(writer.WriteValue);
                    writer.WriteEndArray();
                }
            }

            WriteIfSet(writer, "title", this.Title);
            WriteIfSet(writer, "description", this.Description);
            WriteIfSet(writer, "format", this.Format);
            if (this.MinimumLength.HasValue)
            {
                writer.WritePropertyName("minLength");
                writer.WriteValue(this.MinimumLength.Value);
            }

            if (this.Properties.Count > 0)
            {
                writer.WritePropertyName("properties");
                writer.WriteStartObject();
                foreach (var property in this.Properties)
                {
                    writer.WritePropertyName(property.Key);
                    property.Value.WriteTo(writer);
                }

                writer.WriteEndObject();
            }

            if (this.Required.Count > 0)
            {
                writer.WritePropertyName("required");
                writer.WriteStartArray();
                foreach (var name in this.Required)
                {
                    writer.WriteValue(name);
                }

                writer.WriteEndArray();
            }

            writer.WriteEndObject();
        }

        public override string ToString()
        {
            using var text = new StringWriter();
            using var writer = new JsonTextWriter(text) { Formatting = Formatting.Indented };
            this.WriteTo(writer);
            writer.Flush();
            return text.ToString();
        }

        private static void WriteIfSet(JsonWriter writer, string name, string value)
        {
            if (value != null)
            {
                writer.WritePropertyName(name);
                writer.WriteValue(value);
            }
        }
    }

    internal class JSchemaJsonConverter : JsonConverter<JSchema>
    {
        /// <summary>
        /// Reading is turned off, so Json.NET cannot deserialize this stub's schemas, while the
        /// real JSchema can be loaded from JSON through JSchema.Parse and JSchema.Load.
        /// </summary>
        public override bool CanRead => false;

        public override void WriteJson(JsonWriter writer, JSchema value, JsonSerializer serializer) => value.WriteTo(writer);

        public override JSchema ReadJson(JsonReader reader, Type objectType, JSchema existingValue, bool hasExistingValue, JsonSerializer serializer)
            => throw new NotSupportedException();
    }
}
