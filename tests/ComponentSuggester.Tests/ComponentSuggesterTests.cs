/*
 * Checks the component library scan, the word index with its suggestion model, and the embedding
 * manager, all against a temporary library folder. The constructor fills that folder with
 * Finance/Margin.obc, Costs.obc, an empty folder and a notes.txt, and Dispose deletes it.
 * project() returns a mocked loader that maps each component path to a mocked component with its
 * own equation nodes. EmbeddingsService stands up a local HTTP endpoint, found through
 * OPENAI_BASE_URL, that gives every text one fixed vector. The embedding tests wait for the static
 * manager's scan through initialize() before they assert.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ComponentSuggester;
using FenbeRo;
using Moq;
using Suggester;
using Xunit;

// The project that loads components is a test double (ModelMaker.Tests and Amy.Tests run these jobs
// with 010's Models.Project).
// The embedding manager and the index's IndexUnderEveryWord are static: the tests of this class
// run one after another.
public class ComponentSuggesterTests : IDisposable
{
    /// <summary>
    /// xUnit makes a new instance of the class for each test, so each test gets its own uniquely
    /// named folder.
    /// </summary>
    private readonly DirectoryInfo _library = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "components-" + Guid.NewGuid().ToString("N")));
    private readonly string _margin, _costs;

    public ComponentSuggesterTests()
    {
        Directory.CreateDirectory(Path.Combine(_library.FullName, "Finance"));
        Directory.CreateDirectory(Path.Combine(_library.FullName, "Empty"));
        // The full paths kept here are the keys the loader mock matches on and the values the
        // tests expect back.
        _margin = write(Path.Combine("Finance", "Margin.obc"));
        _costs = write("Costs.obc");
        // A file with another extension; the tree test expects it to be absent from the scan.
        write("notes.txt");
    }

    /// <summary>
    /// A recursive delete, which also removes index.json, embeddings.json and any folders a test
    /// adds.
    /// </summary>
    public void Dispose() => _library.Delete(true);

    /// <summary>
    /// Writes "{}" at a path relative to the library and returns the full path.
    /// </summary>
    private string write(string relativePath)
    {
        var path = Path.Combine(_library.FullName, relativePath);
        File.WriteAllText(path, "{}");
        return path;
    }

    /// <summary>
    /// Builds a mocked equation node whose VariablesUsedInEquation holds variablesUsed placeholder
    /// entries named V0, V1 and so on, so a test can set how many variables an equation uses.
    /// </summary>
    private static IEquationNode node(string name, string equation, int variablesUsed)
    {
        var node = new Mock<IEquationNode>();
        node.Setup(n => n.Name).Returns(name);
        node.Setup(n => n.EquationOBXInternal).Returns(equation);
        var used = new ListOfVariableNamesAndTypes();
        for (var i = 0; i < variablesUsed; i++) used.Add(new VariableNameAndType("V" + i, false, TimeAxis.Primary));
        node.Setup(n => n.VariablesUsedInEquation).Returns(used);
        return node.Object;
    }

    private IProject project()
    {
        var margin = new Mock<IProject>();
        margin.Setup(p => p.Description).Returns("Gross margin from revenue and costs");
        // Revenue has an empty equation and no variables used; the index test expects no
        // suggestion for it, while Gross margin, with two variables, is found.
        margin.Setup(p => p.EquationNodes()).Returns(new[] { node("Gross margin", "[Revenue]-[Costs]", 2), node("Revenue", "", 0) });
        var costs = new Mock<IProject>();
        costs.Setup(p => p.EquationNodes()).Returns(new[] { node("Total costs (%)", "[Fixed]+[Variable]", 2) });
        var loader = new Mock<IProject>();
        // Each setup matches one exact path; a loose Moq mock returns null for any other path.
        loader.Setup(p => p.LoadComponentInternal(_margin)).Returns(margin.Object);
        loader.Setup(p => p.LoadComponentInternal(_costs)).Returns(costs.Object);
        return loader.Object;
    }

    [Fact]
    public void LibraryFolderIsScannedIntoATree()
    {
        var root = new ComponentLibrary(_library.FullName, ".obc").ComponentLibraryStructure();

        // The names are sorted first because the test does not fix the scan order; notes.txt is
        // not expected among them.
        Assert.Equal(new[] { "Costs", "Empty", "Finance" }, root.Children.Select(c => c.FriendlyName).OrderBy(n => n));
        var finance = root.Children.Single(c => c.FriendlyName == "Finance");
        Assert.False(finance.IsFile);
        Assert.Equal(_margin, finance.Children.Single().FullPath);
        Assert.True(finance.Children.Single().IsFile);
        // A folder gives no click command, while a file's command asks the project to load that
        // file's own path.
        Assert.Null(finance.RunOnClick(null));

        var project = new Mock<IProject>();
        finance.Children.Single().RunOnClick(project.Object).Execute(null);
        project.Verify(p => p.RaiseModuleLoadRequested(_margin));
    }

    [Fact]
    public void IndexIsBuiltSavedReloadedAndSuggests()
    {
        var indexFile = new FileInfo(Path.Combine(_library.FullName, "index.json"));
        // IndexUnderEveryWord is static, so the finally block resets it to false for the tests
        // that run later.
        ComponentIndex.IndexUnderEveryWord = true;
        try
        {
            Assert.True(new ComponentIndex(indexFile).UpdateWithCurrentLibrary(new ComponentLibrary(_library.FullName, ".obc"), project()));
        }
        finally
        {
            ComponentIndex.IndexUnderEveryWord = false;
        }

        // The suggester works on the index read back from disk, so the saved format is checked
        // along with the build.
        var reloaded = ComponentIndex.CreateFromFile(indexFile);
        var suggester = new ComponentSuggesterModel(reloaded);
        // "gross MARGIN" still finds Gross margin, so matching ignores case; the component's
        // description comes back with the result.
        var margin = Assert.Single(suggester.SuggestedComponents("gross MARGIN"));
        Assert.Equal(_margin, margin.FullPath);
        Assert.Equal("Gross margin from revenue and costs", margin.Description);
        Assert.Empty(suggester.SuggestedComponents("Revenue"));
        Assert.Equal(_costs, Assert.Single(suggester.SuggestedComponents("Total costs (%)")).FullPath);
        // The name "Total costs (%)" finds Costs, but "%" on its own finds nothing.
        Assert.Empty(suggester.SuggestedComponents("%"));

        // Several words: all of them, or any of them.
        Assert.Empty(suggester.SuggestedComponents(new List<string> { "gross", "costs" }));
        // With all words required, no single component holds both "gross" and "costs"; with any
        // word allowed, "gross" finds Margin and "costs" finds Costs, which gives two.
        suggester.MatchAllWords = false;
        Assert.Equal(2, suggester.SuggestedComponents(new List<string> { "gross", "costs" }).Count);
    }

    [Fact]
    public void IndexFileNamingOtherTypesIsNotLoaded()
    {
        var indexFile = new FileInfo(Path.Combine(_library.FullName, "index.json"));
        // The file names a type through "$type"; the test expects an empty index and the file
        // rewritten as "{}".
        File.WriteAllText(indexFile.FullName, "{\"$type\":\"System.IO.FileInfo, mscorlib\",\"X\":[]}");

        Assert.Empty(ComponentIndex.CreateFromFile(indexFile));
        Assert.Equal("{}", File.ReadAllText(indexFile.FullName));
    }

    [Fact]
    public void MalformedIndexFileGivesANewEmptyIndex()
    {
        var indexFile = new FileInfo(Path.Combine(_library.FullName, "index.json"));
        // Truncated JSON, which cannot be parsed.
        File.WriteAllText(indexFile.FullName, "{\"GROSS MARGIN\":[");

        Assert.Empty(ComponentIndex.CreateFromFile(indexFile));
    }

    [Fact]
    public void IndexLoadedFromItsFileSkipsTheFlagsFolder()
    {
        var indexFile = new FileInfo(Path.Combine(_library.FullName, "index.json"));
        File.WriteAllText(indexFile.FullName, "{}");
        // Dates the empty index file a day back, so it is older than the components written after
        // it.
        File.SetLastWriteTimeUtc(indexFile.FullName, DateTime.UtcNow.AddDays(-1));
        Directory.CreateDirectory(Path.Combine(_library.FullName, "Flags"));
        // The Flags component is loadable and has an equation with two variables, yet the test
        // expects nothing suggested for it after the update.
        var flag = write(Path.Combine("Flags", "Flag.obc"));
        var flagged = new Mock<IProject>();
        flagged.Setup(p => p.EquationNodes()).Returns(new[] { node("Flagged item", "[A]+[B]", 2) });
        var loader = new Mock<IProject>();
        loader.Setup(p => p.LoadComponentInternal(flag)).Returns(flagged.Object);

        var index = ComponentIndex.CreateFromFile(indexFile);
        Assert.True(index.UpdateWithCurrentLibrary(new ComponentLibrary(_library.FullName, ".obc"), loader.Object));
        Assert.Empty(index.Suggest("Flagged item"));
    }

    [Fact]
    public void NearestComponentsAreRankedByCosineSimilarity()
    {
        var unrelated = write("Unrelated.obc");
        // Fixed vectors per path: Margin (0.6,0.8,0), Costs (1,0,0) and Unrelated (-1,0,0); json()
        // escapes the backslashes of the paths so they stay valid JSON keys.
        File.WriteAllText(Path.Combine(_library.FullName, "embeddings.json"),
            "{\"" + json(_margin) + "\":[0.6,0.8,0],\"" + json(_costs) + "\":[1,0,0],\"" + json(unrelated) + "\":[-1,0,0]}");
        using (var service = new EmbeddingsService("[1,0.1,0]"))
        {
            initialize();
            // Against the query vector (1,0.1,0), whose length is about 1.005, Costs scores
            // 1/1.005 ≈ 0.995, Margin 0.68/1.005 ≈ 0.677 and Unrelated ≈ -0.995, so Costs comes
            // before Margin and Unrelated is left out; a 0.9 threshold keeps only Costs.
            Assert.Equal(new[] { _costs, _margin }, ComponentEmbeddingManager.FindNearestComponents("cost of sales"));
            Assert.Equal(new[] { _costs }, ComponentEmbeddingManager.FindNearestComponents("cost of sales", 0.9));
        }
    }

    [Fact]
    public void WithoutTheServiceNewComponentsGetThePlaceholderAndALaterScanEmbedsThem()
    {
        // With a null vector the base URL still names a port, but nothing listens on it.
        using (new EmbeddingsService(null))
        {
            initialize();
            Assert.Empty(ComponentEmbeddingManager.FindNearestComponents("cost of sales"));
        }
        var saved = File.ReadAllText(Path.Combine(_library.FullName, "embeddings.json"));
        // A component scanned without the service is saved with the placeholder vector [0.0].
        Assert.Contains("\"" + json(_costs) + "\":[0.0]", saved);

        // as the program's next start scans with the service at hand
        using (new EmbeddingsService("[1,0,0]"))
        {
            initialize();
            // Now both Costs and Margin get (1,0,0), the same vector as the query, so both are
            // found.
            Assert.Equal(2, ComponentEmbeddingManager.FindNearestComponents("cost of sales").Count);
        }
    }

    private void initialize()
    {
        // Starts the static manager on this library for ".obc" files.
        ComponentEmbeddingManager.Initialize("key", _library, ".obc", path => null);
        while (!ComponentEmbeddingManager.ComponentsScanned) Thread.Sleep(20);
        Thread.Sleep(200);
    }

    /// <summary>
    /// Doubles each backslash so a Windows path can be written as a JSON string.
    /// </summary>
    private static string json(string path) => path.Replace("\\", "\\\\");

    /// <summary>
    /// An embeddings service on this machine, found through OPENAI_BASE_URL, that gives every text
    /// the same vector; with no vector nothing listens on its port.
    /// </summary>
    private sealed class EmbeddingsService : IDisposable
    {
        /// <summary>
        /// Stays null when no vector is given, which is why Dispose closes it with ?.
        /// </summary>
        private readonly HttpListener _listener;

        public EmbeddingsService(string vector)
        {
            // Binding to port 0 makes the system pick a free port; the probe is stopped so the
            // HttpListener can take that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            // The variable is set before the null check, so even without a listener the client is
            // pointed at this port.
            Environment.SetEnvironmentVariable("OPENAI_BASE_URL", "http://localhost:" + port + "/v1");
            if (vector == null) return;
            _listener = new HttpListener();
            // HttpListener prefixes must end with "/"; this one covers every path under /v1/.
            _listener.Prefixes.Add("http://localhost:" + port + "/v1/");
            _listener.Start();
            // A background thread, so it does not keep the test process alive; it answers every
            // request with the same body whatever text was sent.
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        var context = _listener.GetContext();
                        // Shaped as an embeddings response: a data array whose first entry carries
                        // the vector.
                        var body = Encoding.UTF8.GetBytes("{\"data\":[{\"object\":\"embedding\",\"index\":0,\"embedding\":" + vector + "}]}");
                        context.Response.ContentType = "application/json";
                        context.Response.OutputStream.Write(body, 0, body.Length);
                        context.Response.Close();
                    }
                }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener?.Close();
            // Clears the variable so later tests do not reach a service that has gone.
            Environment.SetEnvironmentVariable("OPENAI_BASE_URL", null);
        }
    }
}
