// Stand-in for Breeze.WebApi (not served by NuGet here): only what 005's controllers use.
// [BreezeController] gives a controller the JSON a Breeze client reads: references kept as
// $id/$ref, the entity type in $type, nulls left out, dates in ISO 8601 (UTC).
// SaveResult is what a save answers: the saved entities, the temporary keys mapped to the keys
// the store gave them, and the errors.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http.Formatting;
using System.Web.Http.Controllers;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Breeze.WebApi
{
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = true)]
    public class BreezeControllerAttribute : Attribute, IControllerConfiguration
    {
        public static JsonSerializerSettings CreateJsonSerializerSettings()
        {
            var settings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
                PreserveReferencesHandling = PreserveReferencesHandling.Objects,
                ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
                TypeNameHandling = TypeNameHandling.Objects,
                TypeNameAssemblyFormatHandling = TypeNameAssemblyFormatHandling.Simple
            };
            settings.Converters.Add(new IsoDateTimeConverter { DateTimeStyles = System.Globalization.DateTimeStyles.AdjustToUniversal });
            return settings;
        }

        public void Initialize(HttpControllerSettings settings, HttpControllerDescriptor descriptor)
        {
            foreach (var old in settings.Formatters.OfType<JsonMediaTypeFormatter>().ToList())
            {
                settings.Formatters.Remove(old);
            }
            settings.Formatters.Insert(0, new JsonMediaTypeFormatter { SerializerSettings = CreateJsonSerializerSettings() });
        }
    }

    public class KeyMapping
    {
        public string EntityTypeName { get; set; }
        public object TempValue { get; set; }
        public object RealValue { get; set; }
    }

    public class SaveResult
    {
        public List<object> Entities { get; set; }
        public List<KeyMapping> KeyMappings { get; set; }
        public List<object> Errors { get; set; }
    }
}
