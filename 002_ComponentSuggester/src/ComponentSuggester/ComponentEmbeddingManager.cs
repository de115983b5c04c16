/*
 * Gives components a semantic search. Each component file's description is sent to a remote
 * embeddings service, and the resulting vectors are cached in a JSON file keyed by full path. A
 * request is then matched against the cache by cosine similarity. Initialize stores its arguments
 * in static fields and must run before FindNearestComponents reads the key and the map. It loads
 * the cache, then scans the folder on a background task that fills the same map in place, writes
 * the file and has the map reloaded from it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using FenbeRo;
using Newtonsoft.Json;

namespace ComponentSuggester
{
    public static class ComponentEmbeddingManager
    {
        /// <summary>
        /// Maps a component file's full path to its embedding; a one-element array marks a request
        /// that failed.
        /// </summary>
        private static Dictionary<string, float[]> embeddings = new Dictionary<string, float[]>();
        private static string ComponentsExtension;

        public static void Initialize(
            string openAIKey,
            DirectoryInfo componentsDirectory,
            string componentsExtension,
            Func<string, IProject> loadComponentAsProject)
        {
            OpenAIKey = openAIKey;
            ComponentsDirectory = componentsDirectory;
            LoadComponentAsProject = loadComponentAsProject;
            // Turns an extension such as ".cmp" into the search pattern "*.cmp", so the extension
            // is expected with its dot.
            ComponentsExtension = "*"+componentsExtension;
            internalInitialize();
        }

        private static void internalInitialize()
        {
            embeddings = LoadEmbeddingsFromFile(ComponentsDirectory.FullName);
            // LoadEmbeddingsFromFile gives null when there is no cache file, and also when the
            // file holds the JSON literal null.
            if (embeddings == null) embeddings = new Dictionary<string, float[]>();
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            // The scan receives the live map, so entries appear in it as they are fetched, before
            // the reload.
            processComponents = new Task(() => { ScanAndProcessNewComponentsAsync(embeddings, ComponentsDirectory.FullName, OpenAIKey, ComponentsExtension, LoadComponentAsProject); });
            processComponents.Start();
            // After the scan the map is reloaded from disk; where there is no file (the folder holds
            // no component, or is missing) the map stays as it was.
            processComponents.ContinueWith(t => { embeddings = LoadEmbeddingsFromFile(ComponentsDirectory.FullName) ?? embeddings; });
        }

        /// <summary>
        /// Becomes true once the scan task ends, whether it finished or threw; the reload
        /// continuation may still be running then.
        /// </summary>
        public static bool ComponentsScanned => (processComponents != null && processComponents.IsCompleted);

        /// <summary>
        /// Only files not yet keyed in the map, or keyed with the one-element placeholder, are sent for
        /// embedding; keys are full paths, so a moved or renamed file counts as new and the old entry stays.
        /// </summary>
        private static void ScanAndProcessNewComponentsAsync(
            Dictionary<string, float[]> pEmbeddings,
            string componentsDirectory,
            string openAIKey,
            string componentsExtension,
            Func<string, IProject> loadComponentAsProject)
        {
            bool newComponentFound = false;
            foreach (var file in Directory.EnumerateFiles(componentsDirectory, componentsExtension, SearchOption.AllDirectories))
            {
                // Skips files that already have a real vector; a missing entry or a placeholder
                // falls through and is fetched again.
                if (pEmbeddings.ContainsKey(file) && pEmbeddings[file].Length > 1) continue;
                // Set for placeholders too, so the cache file is rewritten whenever any request
                // was made, successful or not.
                newComponentFound = true;
                var embedding = GetEmbedding(descriptionOfComponent(file, loadComponentAsProject), openAIKey);
                pEmbeddings[file] = embedding;
            }

            if (newComponentFound)
            {
                SaveEmbeddingsToFile(componentsDirectory, pEmbeddings);
            }
        }
        
        private static string descriptionOfComponent(string componentFilePath, Func<string, IProject> loadComponentAsProject)
        {
            var component = loadComponentAsProject(componentFilePath);
            // A component that cannot be loaded yields an empty description, which is still sent
            // for embedding.
            if (component == null) return "";
            return component.Description;
        }

        private static Dictionary<string, float[]> LoadEmbeddingsFromFile(string directory)
        {
            if (File.Exists(Path.Combine(directory, EmbeddingsFilePath)))
            {
                return JsonConvert.DeserializeObject<Dictionary<string, float[]>>(File.ReadAllText(Path.Combine(directory, EmbeddingsFilePath)));
            }
            return null;
        }

        private static void SaveEmbeddingsToFile(string directory, Dictionary<string, float[]> pEmbeddings)
        {
            var json = JsonConvert.SerializeObject(pEmbeddings);
            File.WriteAllText(Path.Combine(directory, EmbeddingsFilePath), json);
        }

        private static float[] GetEmbedding(string text, string openAIKey)
        {
            try
            {
                using (var httpClient = new HttpClient())
                {
                    httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", openAIKey);
                    var request = new { model = "text-embedding-ada-002", input = text };
                    var json = JsonConvert.SerializeObject(request);
                    var content = new StringContent(json, Encoding.UTF8, "application/json");

                    // OPENAI_BASE_URL (e.g. http://127.0.0.1:8765/v1, the local stand-in) points it at another service.
                    var response = httpClient.PostAsync((Environment.GetEnvironmentVariable("OPENAI_BASE_URL") ?? "https://api.openai.com/v1").TrimEnd('/') + "/embeddings", content).Result;
                    if (response.IsSuccessStatusCode)
                    {
                        var resultJson = response.Content.ReadAsStringAsync().Result;
                        var result = JsonConvert.DeserializeObject<EmbeddingResponse>(resultJson);
                        // One input string is sent, so only the first item of the reply's data
                        // list is used.
                        return result.Data.First().Embedding;
                    }

                    // A non-success status, like any exception below, returns the one-element
                    // placeholder instead of throwing.
                    return new float[1];
                }
            }
            catch (Exception)
            {
                return new float[1];
            }
        }

        private const string EmbeddingsFilePath = "embeddings.json";

        private static string OpenAIKey;
        private static Task processComponents;
        private static DirectoryInfo ComponentsDirectory;
        private static Func<string, IProject> LoadComponentAsProject;

        /// <summary>
        /// Embeds the request and scores every cached vector of the same length, keeping scores at
        /// or above minimumSimilarity, then returns up to numberOfNeighbors paths, best first. If
        /// the request fails it has length 1, so only placeholders pass the length check. Their
        /// score is 0/0, which is NaN, and NaN &gt;= any minimum is false, so the result is empty.
        /// </summary>
        public static List<string> FindNearestComponents(string userRequest, double minimumSimilarity = 0.0, int numberOfNeighbors = 3)
        {
            var requestEmbedding = GetEmbedding(userRequest, OpenAIKey);
            var myLength = requestEmbedding.Length;
            var distances = new Dictionary<string, double>();
            foreach (var embedding in embeddings)
            {
                try
                {
                    var otherEmbedding = embedding.Value;
                    // CosineSimilarity indexes both arrays by the first one's length, so vectors
                    // of another length are skipped.
                    if (otherEmbedding.Length != myLength) continue;

                    var vectorDistance = CosineSimilarity(requestEmbedding, otherEmbedding);
                    if (vectorDistance >= minimumSimilarity)
                    {
                        distances[embedding.Key] = vectorDistance;
                    }
                }
                catch (Exception e)
                {
                    Telemetry.SubmitException(e);
                    return new List<string>();
                }
            }

            if (distances.Any())
            {
                // A numberOfNeighbors of zero or less yields an empty list through Take.
                return distances.OrderByDescending(kvp => kvp.Value).Take(numberOfNeighbors).Select(kvp => kvp.Key).ToList();
            }

            return new List<string>();
        }

        /// <summary>
        /// Returns dot(A,B)/(|A|·|B|), from -1 to 1; for example [1,0] and [1,1] give 1/(1·1.414) ≈
        /// 0.707. An all-zero vector gives NaN.
        /// </summary>
        private static double CosineSimilarity(float[] vectorA, float[] vectorB)
        {
            double dotProduct = 0.0;
            double magnitudeA = 0.0;
            double magnitudeB = 0.0;

            for (int i = 0; i < vectorA.Length; i++)
            {
                dotProduct += vectorA[i] * vectorB[i];
                magnitudeA += Math.Pow(vectorA[i], 2);
                magnitudeB += Math.Pow(vectorB[i], 2);
            }

            return dotProduct / (Math.Sqrt(magnitudeA) * Math.Sqrt(magnitudeB));
        }
    }

    public class EmbeddingResponse
    {
        [JsonProperty("data")]
        public List<EmbeddingData> Data { get; set; }
    }

    public class EmbeddingData
    {
        [JsonProperty("object")]
        public string Object { get; set; }

        [JsonProperty("index")]
        public int Index { get; set; }

        [JsonProperty("embedding")]
        public float[] Embedding { get; set; }
    }
}
