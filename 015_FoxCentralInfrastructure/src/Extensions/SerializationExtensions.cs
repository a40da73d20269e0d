/*
 * Exposes Newtonsoft.Json with default settings as extension methods: ToJson serializes any value,
 * and ToObject parses a JSON string into T.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.Extensions
{
	public static class SerializationExtensions
	{
		public static string ToJson<T>(this T target)
		{
			return JsonConvert.SerializeObject(target);
		}

		public static T ToObject<T>(this string target)
		{
			return JsonConvert.DeserializeObject<T>(target);
		}
	}
}
