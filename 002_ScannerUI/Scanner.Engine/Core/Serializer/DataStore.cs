/*
 * Persists the whole StationState as one indented JSON file, station.json: Read and Change each
 * load it anew, and Change writes the changed state back. One static lock covers every instance,
 * so a change is a whole load, modify and save step within the process.
 */
using System;
using System.Configuration;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Scanner.Engine.Core.Serializer
{
    /// <summary>
    /// Keeps the <see cref="StationState"/> as JSON in the data folder that the setting
    /// "DataFolder" names; each call reads the file and each change writes it back.
    /// </summary>
    public class DataStore
    {
        private static readonly object Lock = new object();

        /// <summary>
        /// Enums are written as their names; ExamFile and ReferenceData read with these settings
        /// too.
        /// </summary>
        public static readonly JsonSerializerSettings Settings = new JsonSerializerSettings
        {
            Formatting = Formatting.Indented,
            Converters = { new StringEnumConverter() }
        };

        public DataStore() : this(ConfigurationManager.AppSettings["DataFolder"])
        {
        }

        public DataStore(string folder)
        {
            // Environment variables in the folder are expanded; a missing setting throws.
            Folder = Environment.ExpandEnvironmentVariables(folder ?? throw new ConfigurationErrorsException("The setting DataFolder is missing."));
        }

        public string Folder { get; }

        private string FileName => Path.Combine(Folder, "station.json");

        public T Read<T>(Func<StationState, T> read)
        {
            lock (Lock)
                return read(Load());
        }

        public T Change<T>(Func<StationState, T> change)
        {
            lock (Lock)
            {
                var state = Load();
                var result = change(state);
                // The folder is created on the first write; until then Load returns an empty
                // state.
                Directory.CreateDirectory(Folder);
                File.WriteAllText(FileName, JsonConvert.SerializeObject(state, Settings));
                return result;
            }
        }

        private StationState Load() => File.Exists(FileName)
            ? JsonConvert.DeserializeObject<StationState>(File.ReadAllText(FileName), Settings)
            : new StationState();
    }
}
