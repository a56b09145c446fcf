using System;
using Newtonsoft.Json;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Writes a session as its "start-end" text (an empty session as ""), and reads it back
    /// through the text constructor.
    /// </summary>
    public class SessionTimeRangeConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(SessionTimeRange);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var range = value as SessionTimeRange;
            if (range == null)
                writer.WriteNull();
            else
                writer.WriteValue(range.IsEmpty ? string.Empty : range.ToJsonString());
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (reader.TokenType == JsonToken.Null)
                return null;
            var text = reader.Value as string;
            return string.IsNullOrEmpty(text) ? SessionTimeRange.Empty : new SessionTimeRange(text);
        }
    }
}
