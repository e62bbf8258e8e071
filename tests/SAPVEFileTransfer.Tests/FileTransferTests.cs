/*
 * Tests the download manager against a loopback HTTP server, URL redirection checks from whitelist
 * patterns, the XML policy file and the registry policy, and COM self-registration. The static
 * constructor points XDG_CONFIG_HOME at a fresh temporary folder and installs a composition
 * container before any test runs. Serve starts the server on a free port, and Download starts a
 * task and blocks until its Completed event fires. Tests that write the policy file or registry
 * keys remove them in finally.
 */
using System;
using System.ComponentModel.Composition.Hosting;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Microsoft.Win32;
using SAP.VE.FileTransfer;
using SAP.VE.FileTransfer.Interop;
using Xunit;

// One class: the tests share the process-wide container, the settings folder and the registry, so
// they run one after another.
public class FileTransferTests
{
  /// <summary>
  /// Registry path whose policy values, as the precedence test shows, override the XML file.
  /// </summary>
  private const string PolicyKey = @"Software\Policies\SAP\SAP 3D Visual Enterprise";
  /// <summary>
  /// A fresh folder per run keeps earlier policy files out of these tests.
  /// </summary>
  private static readonly string ConfigHome = Path.Combine(Path.GetTempPath(), "ft-tests-" + Guid.NewGuid().ToString("N"));
  /// <summary>
  /// The redirection policy file below the config home that each new DownloadContext reads.
  /// </summary>
  private static readonly string XmlFile = Path.Combine(ConfigHome, "SAP", "SAP 3D Visual Enterprise", "URLRedirection.xml");

  static FileTransferTests()
  {
    // The URL redirection file is read from the application data folder, here a fresh one.
    Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ConfigHome);
    // Tests write the policy file directly, so its folder has to exist first.
    Directory.CreateDirectory(Path.GetDirectoryName(XmlFile));
    // In process, as ComServer composes it.
    var container = new CompositionContainer(new AssemblyCatalog(typeof(DownloadManager).Assembly));
    // The provider returns the same container on every call, so every lookup shares one set of
    // composed parts.
    CompContainer.SetContainerProvider(new CompContainerProvider(() => container));
  }

  // Serves /file.txt, and redirects /same to /file.txt and /other to the same file on another origin.
  private static string Serve(out HttpListener listener)
  {
    // Binding to port 0 lets the system pick a free port. Stopping the probe releases that port
    // for HttpListener.
    var probe = new TcpListener(IPAddress.Loopback, 0);
    probe.Start();
    var root = string.Format("http://127.0.0.1:{0}/", ((IPEndPoint)probe.LocalEndpoint).Port);
    probe.Stop();
    var server = listener = new HttpListener();
    server.Prefixes.Add(root);
    server.Start();
    new Thread(() =>
    {
      try
      {
        while (true)
        {
          // GetContext blocks for the next request. Stopping the listener makes it throw, which
          // ends the loop through the catch below.
          var context = server.GetContext();
          var path = context.Request.Url.AbsolutePath;
          if (path == "/same" || path == "/other")
          {
            context.Response.StatusCode = 302;
            // The /other target uses localhost instead of 127.0.0.1. That differs in host, so it
            // counts as another origin even on the same port.
            context.Response.RedirectLocation = path == "/same" ? "/file.txt" : root.Replace("127.0.0.1", "localhost") + "file.txt";
          }
          else
          {
            var body = Encoding.UTF8.GetBytes("payload");
            context.Response.OutputStream.Write(body, 0, body.Length);
          }
          context.Response.Close();
        }
      }
      catch (Exception) { } // listener stopped
    }) { IsBackground = true }.Start();
    return root;
  }

  private static IDownloadTask2 Download(DownloadManager manager, string uri, string folder)
  {
    var task = manager.CreateDownloadTask2(uri, folder);
    var completed = new ManualResetEvent(false);
    task.Completed += (s, t) => completed.Set();
    task.Start();
    // The 30-second limit turns a download that never completes into a test failure.
    Assert.True(completed.WaitOne(TimeSpan.FromSeconds(30)));
    return task;
  }

  [Fact]
  public void DownloadManager_DownloadsFromLoopbackServer()
  {
    HttpListener listener;
    var root = Serve(out listener);
    var folder = Path.Combine(ConfigHome, "download");
    try
    {
      var manager = new DownloadManager();
      IDownloadTask2 created = null;
      // DownloadTask2Created hands out the same task object that CreateDownloadTask2 returns.
      manager.DownloadTask2Created += (s, t) => created = t;
      Assert.True(manager.IsProtocolSupported(root + "file.txt"));

      var task = Download(manager, root + "file.txt", folder);

      Assert.Same(task, created);
      Assert.Equal(DownloadTaskState.Completed, task.State);
      // The local file takes the last URL segment as its name inside the target folder.
      Assert.Equal(Path.Combine(folder, "file.txt"), task.LocalFile);
      Assert.Equal("payload", File.ReadAllText(task.LocalFile));
    }
    finally
    {
      listener.Stop();
    }
  }

  [Fact]
  public void DownloadManager_FollowsSameOriginRedirectOnly()
  {
    HttpListener listener;
    var root = Serve(out listener);
    var folder = Path.Combine(ConfigHome, "redirect");
    try
    {
      var manager = new DownloadManager();

      // The same-origin redirect ends at file.txt. The cross-origin one fails with a message
      // containing "not allowed".
      var same = Download(manager, root + "same", folder);
      var other = Download(manager, root + "other", folder);

      Assert.Equal(Path.Combine(folder, "file.txt"), same.LocalFile);
      Assert.Equal(DownloadTaskState.Failed, other.State);
      Assert.Contains("not allowed", other.ErrorMessage);
    }
    finally
    {
      listener.Stop();
    }
  }

  [Fact]
  public void DownloadManager_RejectsUnsupportedProtocol_AndRaisesGroupCreated()
  {
    var manager = new DownloadManager();
    IDownloadTaskGroup created = null;
    manager.DownloadTaskGroupCreated += (s, g) => created = g;

    // CreateDownloadTaskGroup raises DownloadTaskGroupCreated with the group it returns.
    Assert.Same(manager.CreateDownloadTaskGroup("models"), created);
    Assert.False(manager.IsProtocolSupported("ftp://127.0.0.1/file.txt"));
    // Creating a task for an unsupported scheme throws instead of returning a task.
    Assert.Throws<ArgumentException>(() => manager.CreateDownloadTask("ftp://127.0.0.1/file.txt", ConfigHome));
  }

  [Fact]
  public void UrlRedirection_AllowsSameOriginAndWhitelistWildcards()
  {
    // "*" matches a subdomain label and "?" a single character, so "host?:8080" accepts
    // host1:8080.
    var whitelist = new[] { DownloadContext.ConstructRegex("https://*.example.org"), DownloadContext.ConstructRegex("http://host?:8080") };

    // An explicit :80 equals http's default port, so this is the same origin despite a different
    // path and query. Port 8080 is not.
    Assert.True(DownloadContext.IsAllowedUrlRedirection("http://a.test/x", "http://a.test:80/y?z", whitelist));
    Assert.False(DownloadContext.IsAllowedUrlRedirection("http://a.test/x", "http://a.test:8080/x", whitelist));
    Assert.True(DownloadContext.IsAllowedUrlRedirection("http://a.test/x", "https://files.example.org/f", whitelist));
    Assert.True(DownloadContext.IsAllowedUrlRedirection("http://a.test/x", "http://host1:8080/f", whitelist));
    // A whitelisted name followed by another domain is rejected, so a pattern must match the whole
    // host.
    Assert.False(DownloadContext.IsAllowedUrlRedirection("http://a.test/x", "https://example.org.evil.test/f", whitelist));
    // A source that is not a URI is refused.
    Assert.False(DownloadContext.IsAllowedUrlRedirection("not a uri", "http://a.test/x", whitelist));
  }

  [Fact]
  public void UrlRedirection_ReadsXmlFileValidatedAgainstSchema()
  {
    const string ns = "http://schemas.sap.com/VE/UrlRedirection/2014/Feb";
    try
    {
      // The spaces around the domain are trimmed before the pattern is built.
      File.WriteAllText(XmlFile, "<UrlRedirectionPolicy xmlns='" + ns + "'><Whitelist UrlProtection='true'><Domain> https://*.example.org </Domain></Whitelist></UrlRedirectionPolicy>");
      var context = new DownloadContext();
      Assert.False(context.AllowAnyUrlRedirection);
      Assert.True(context.IsAllowedUrlRedirection("http://a.test/", "https://files.example.org/f"));
      Assert.False(context.IsAllowedUrlRedirection("http://a.test/", "https://other.test/f"));

      // UrlProtection='false' turns protection off, so any redirection is allowed.
      File.WriteAllText(XmlFile, "<UrlRedirectionPolicy xmlns='" + ns + "'><Whitelist UrlProtection='false'/></UrlRedirectionPolicy>");
      Assert.True(new DownloadContext().AllowAnyUrlRedirection);

      // Not valid against the schema (no UrlProtection): protection stays on with an empty whitelist.
      File.WriteAllText(XmlFile, "<UrlRedirectionPolicy xmlns='" + ns + "'><Whitelist><Domain>https://*.example.org</Domain></Whitelist></UrlRedirectionPolicy>");
      // A new context is needed because a DownloadContext reads the policy when it is built.
      context = new DownloadContext();
      Assert.False(context.AllowAnyUrlRedirection);
      Assert.False(context.IsAllowedUrlRedirection("http://a.test/", "https://files.example.org/f"));
    }
    finally
    {
      File.Delete(XmlFile);
    }
  }

  [Fact]
  public void UrlRedirection_GroupPolicyTakesPrecedenceOverXmlFile()
  {
    try
    {
      File.WriteAllText(XmlFile, "<UrlRedirectionPolicy xmlns='http://schemas.sap.com/VE/UrlRedirection/2014/Feb'><Whitelist UrlProtection='false'/></UrlRedirectionPolicy>");
      // The registry turns protection on with one whitelisted pattern, stored as a value name,
      // while the file would allow everything. The results show that the registry wins.
      using (var policy = Registry.CurrentUser.CreateSubKey(PolicyKey))
      using (var whitelist = policy.CreateSubKey("URLWhiteList"))
      {
        policy.SetValue("URLRedirectProtection", 1, RegistryValueKind.DWord);
        whitelist.SetValue("https://*.example.org", "");
      }
      var context = new DownloadContext();

      Assert.False(context.AllowAnyUrlRedirection);
      Assert.True(context.IsAllowedUrlRedirection("http://a.test/", "https://files.example.org/f"));
      Assert.False(context.IsAllowedUrlRedirection("http://a.test/", "https://other.test/f"));
    }
    finally
    {
      File.Delete(XmlFile);
      // Passing false means no exception is thrown if the key is already gone.
      Registry.CurrentUser.DeleteSubKeyTree(PolicyKey, false);
    }
  }

  [Fact]
  public void Register_TurnsInprocRegistrationIntoLocalServer_AndUnregisterRemovesIt()
  {
    // The class key is named after the type's GUID in braces form.
    var clsidKey = @"CLSID\" + typeof(DownloadManager).GUID.ToString("B");
    // A pre-created InprocServer32 key stands in for an in-process registration that Register must
    // replace.
    Registry.ClassesRoot.CreateSubKey(clsidKey + @"\InprocServer32").Close();
    try
    {
      DownloadManager.Register(typeof(DownloadManager));

      using (var key = Registry.ClassesRoot.OpenSubKey(clsidKey))
      {
        Assert.Null(key.OpenSubKey("InprocServer32"));
        // LocalServer32's default value points at the assembly file.
        Assert.Equal(typeof(DownloadManager).Assembly.Location, key.OpenSubKey("LocalServer32").GetValue(""));
      }
      DownloadManager.Unregister(typeof(DownloadManager));
      // Unregister removes the whole class key, not just the server subkey.
      Assert.Null(Registry.ClassesRoot.OpenSubKey(clsidKey));
    }
    finally
    {
      Registry.ClassesRoot.DeleteSubKeyTree(clsidKey, false);
    }
  }
}
