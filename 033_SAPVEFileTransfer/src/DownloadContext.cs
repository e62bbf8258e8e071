/*
 * Decides whether a download may follow an HTTP redirect from one URI to another. At construction
 * it reads settings from the per-user group policy key when that key holds the protection value,
 * and otherwise from an XML file under the roaming application data folder. Each source yields an
 * allow-any flag and a list of wildcard patterns. The patterns are compiled once into anchored
 * regexes, and every later check compares the origins of source and target, then tests the target
 * against those regexes. Read errors that are caught leave protection on.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Win32;
using System.ComponentModel.Composition;
using System.Text.RegularExpressions;
using System.Text;
using System.Collections.Generic;


namespace SAP.VE.FileTransfer
{
  /// <summary>
  /// Shared creation means one instance per container, so the settings are read only once.
  /// </summary>
  [PartCreationPolicy(CreationPolicy.Shared)]
  [Export(typeof(IDownloadContext))]
  public class DownloadContext : IDownloadContext
  {
    private static readonly string _thisClassName = typeof(DownloadContext).Name;

    private readonly bool _allowAnyUrlRedirection;
    private readonly Regex[] _domainWhitelist;


    public DownloadContext()
    {
      // Determine if URL redirection protection (and thereby whitelist support) is on.
      UrlRedirectionReader urlRedirectionProtectionAttributeReader;
      // Group policy is used only when the protection value exists under the policy key. A missing
      // key, a missing value or a registry error falls back to the XML file.
      if (!GroupPolicyUrlRedirectionReader.IsUrlRedirectionGroupPolicyOn())
      {
        urlRedirectionProtectionAttributeReader = new XmlFileUrlRedirectionReader();
      }
      else
      {
        urlRedirectionProtectionAttributeReader = new GroupPolicyUrlRedirectionReader();
      }
      var urlRedirectionProtectionAttribute = urlRedirectionProtectionAttributeReader;

      // Unpack the attribute value into internal fields:
      _allowAnyUrlRedirection = urlRedirectionProtectionAttribute.AllowAnyUrlRedirection;
      // Every pattern is turned into a regex here, so later checks do no parsing of patterns.
      _domainWhitelist = urlRedirectionProtectionAttribute.DomainWhitelist.Select(ConstructRegex).ToArray();
      if (_allowAnyUrlRedirection)
      {
        Logger.Write(LogSeverity.Info, _thisClassName, string.Format("URL redirection protection is OFF."));
      }
      else
      {
        Logger.Write(LogSeverity.Info, _thisClassName, string.Format("URL redirection protection is ON. The whitelist contains {0} URL pattern(s).", _domainWhitelist.Length));
      }
    }

    /// <summary>
    /// Converts the wildcards of a whitelist entry input string into a regex.
    /// </summary>
    /// <param name="stringWithWildCards">A whitelist entry input with the wildcards '*' and '?'.</param>
    public static Regex ConstructRegex(string stringWithWildCards)
    {
      // The initial capacity covers the input plus the two anchors; wildcards and escapes may grow
      // the buffer beyond it.
      var regex = new StringBuilder(stringWithWildCards.Length + 2);

      // Add the mandatory match of the string beginning.
      regex.Append('^');

      foreach (var ch in stringWithWildCards)
      {
        switch (ch)
        {
          case '?':
            regex.Append(".");
            break;
          case '*':
            regex.Append(".*");
            break;
          default:
            var escapedLiteralPart = System.Text.RegularExpressions.Regex.Escape(ch.ToString());
            regex.Append(escapedLiteralPart);
            break;
        }
      }

      // Add the mandatory match of the string end.
      regex.Append('$');

      // No RegexOptions are passed, so matching is case-sensitive.
      return new Regex(regex.ToString());
    }

    public bool AllowAnyUrlRedirection
    {
      get
      {
        return _allowAnyUrlRedirection;
      }
    }

    /// <summary>
    /// Checks whether URL redirection from source URI to target URI is allowed by the context.
    /// </summary>
    /// <param name="sourceUri">Original URI of HTTP request.</param>
    /// <param name="targetUri">Target URI of redirection.</param>
    /// <returns>true if the URL redirection is allowed; false otherwise.</returns>
    public bool IsAllowedUrlRedirection(string sourceUri, string targetUri)
    {
      // When protection is off, neither URI is parsed, so even malformed URIs are allowed.
      if (_allowAnyUrlRedirection)
      {
        // URL redirection protection is OFF. Any URL redirection is allowed.
        return true;
      }
      else
      {
        // Check if target URL is allowed by the whitelist.
        return IsAllowedUrlRedirection(sourceUri, targetUri, _domainWhitelist);
      }
    }

    /// <summary>
    /// Checks whether URL redirection from source URI to target URI is allowed by a specific whitelist.
    /// </summary>
    /// <param name="sourceUri">Original URI of HTTP request.</param>
    /// <param name="targetUri">Target URI of redirection.</param>
    /// <param name="domainWhiteList">Explicit user whitelist.</param>
    /// <returns>true if the URL redirection is allowed; false otherwise.</returns>
    public static bool IsAllowedUrlRedirection(string sourceUri, string targetUri, Regex[] domainWhiteList)
    {
      var sourceDomain = string.Empty;
      var sourceDomainWithPort = string.Empty;
      Uri sourceUriAsUriObject;
      // A source URI that cannot be parsed rejects the redirect with a logged error instead of
      // throwing.
      try
      {
        // Calculate original domain of HTTP request.
        sourceUriAsUriObject = new Uri(sourceUri);
        sourceDomain = GetDomain(sourceUriAsUriObject);
        sourceDomainWithPort = GetDomainWithPort(sourceUriAsUriObject);
      }
      catch (UriFormatException e)
      {
        Logger.Write(LogSeverity.Error, _thisClassName, string.Format("Source URI '{0}' has incorrect format: {1}", sourceUri, e.Message));
        return false;
      }

      Uri targetUriAsUriObject;
      string targetDomain;
      string targetDomainWithPort;
      // The target gets the same treatment: a format error means the redirect is refused.
      try
      {
        // Calculate target domain of redirection.
        targetUriAsUriObject = new Uri(targetUri);
        targetDomain = GetDomain(targetUriAsUriObject);
        targetDomainWithPort = GetDomainWithPort(targetUriAsUriObject);
      }
      catch (UriFormatException e)
      {
        Logger.Write(LogSeverity.Error, _thisClassName, string.Format("Target URI '{0}' has incorrect format: {1}", targetUri, e.Message));
        return false;
      }

      return (sourceDomainWithPort == targetDomainWithPort) || (domainWhiteList.Any(whiteListRegex => whiteListRegex.IsMatch(targetDomainWithPort) || whiteListRegex.IsMatch(targetDomain)));
    }

    public static string GetDomain(Uri uri)
    {
      return uri.GetLeftPart(UriPartial.Authority);
    }

    public static string GetDomainWithPort(Uri uri)
    {
      string domain = GetDomain(uri);

      return uri.IsDefaultPort ? domain + ":" + uri.Port : domain;
    }

    /// <summary>
    /// Defaults are protection on and an empty whitelist; subclass constructors overwrite them only
    /// when their source is read successfully.
    /// </summary>
    public abstract class UrlRedirectionReader
    {
      public bool AllowAnyUrlRedirection { get; protected set; }
      public List<string> DomainWhitelist { get; protected set; }

      public UrlRedirectionReader()
      {
        AllowAnyUrlRedirection = false;
        DomainWhitelist = new List<string>();
      }
    }

    private class GroupPolicyUrlRedirectionReader : UrlRedirectionReader
    {
      private const string RootRegistryKey = "Software\\Policies\\SAP\\SAP 3D Visual Enterprise";
      private const string UrlRedirectProtectionRegistryValueName = "URLRedirectProtection";
      private static readonly string UrlWhitelistRegistryKey = "Software\\Policies\\SAP\\SAP 3D Visual Enterprise\\URLWhiteList";

      /// <summary>
      /// Only the presence of the value is checked, not its type or content.
      /// </summary>
      public static bool IsUrlRedirectionGroupPolicyOn()
      {
        try
        {
          using (var policyNode = Registry.CurrentUser.OpenSubKey(RootRegistryKey))
          {
            if (policyNode == null)
              return false;

            return (policyNode.GetValue(UrlRedirectProtectionRegistryValueName) != null);
          }
        }
        catch (Exception ex)
        {
          Logger.Write(LogSeverity.Error, _thisClassName, string.Format("Failed to check existence of URL redirection group policy: {0}", ex.Message));
          return false;
        }
      }

      public GroupPolicyUrlRedirectionReader()
      {
        try
        {
          // It is assumed that all values have been written all together (just ACL-ed all together).
          // => No need for checking CooptionCode.
          using (var policyNode = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RootRegistryKey))
          {
            if (policyNode != null)
            {
              // Evaluate URL redirection protection attribute.
              var valueOfUrlRedirectProtectionAttribute = policyNode.GetValue(UrlRedirectProtectionRegistryValueName) as int?;
              if (valueOfUrlRedirectProtectionAttribute != null)
              {
                // Zero or a negative value turns protection off; any positive value keeps it on
                // and causes the whitelist to be read.
                AllowAnyUrlRedirection = ((valueOfUrlRedirectProtectionAttribute <= 0));
                Logger.Write(LogSeverity.Info, _thisClassName, "URL redirection settings defined in Group Policy.");
                if (!AllowAnyUrlRedirection)
                {
                  // Evaluate whitelist.
                  try
                  {
                    using (var whiteListNode = Registry.CurrentUser.OpenSubKey(UrlWhitelistRegistryKey))
                    {
                      if (whiteListNode != null)
                      {
                        // Patterns are the value names under the whitelist key, not their data.
                        // Names are trimmed, and empty ones, such as the unnamed default value,
                        // are dropped.
                        var validWhitelistValues = (from value in whiteListNode.GetValueNames() where value != null select value.Trim() into trimmedValue where trimmedValue != string.Empty select trimmedValue).ToArray();

                        DomainWhitelist.AddRange(validWhitelistValues);
                      }
                    }
                  }
                  catch (Exception ex)
                  {
                    // A failure while reading the list discards any entries already added, so only
                    // same-origin redirects are allowed.
                    AllowAnyUrlRedirection = false;
                    DomainWhitelist.Clear();
                    Logger.Write(LogSeverity.Error, _thisClassName, string.Format("Failed to read whitelist from URL redirection group policy: {0}", ex.Message));
                  }
                }
              }
            }
          }
        }
        catch (Exception ex)
        {
          AllowAnyUrlRedirection = false;
          Logger.Write(LogSeverity.Error, _thisClassName, string.Format("Failed to read redirection protection attribute from URL redirection group policy: {0}", ex.Message));
        }
      }
    }

    /// <summary>
    /// XSD schema compliant xml URL redirection settings file reader.
    /// </summary>
    private class XmlFileUrlRedirectionReader : UrlRedirectionReader
    {
      /// <summary>
      /// Namespace, element and attribute names used to look up parts of the settings document.
      /// </summary>
      private static class NS
      {
        public const string UrlRedirection = "http://schemas.sap.com/VE/UrlRedirection/2014/Feb";
      }

      private static class E
      {
        public const string Domain = "Domain";
        public const string UrlRedirectionPolicy = "UrlRedirectionPolicy";
        public const string Whitelist = "Whitelist";
      }

      private static class A
      {
        public const string UrlProtection = "UrlProtection";
      }

      private static readonly string _urlRedirectionSettingsXmlLocation = Path.Combine(
          Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
          Path.Combine(
          "SAP",
          Path.Combine(
          "SAP 3D Visual Enterprise",
          "URLRedirection.xml")));
      private const string _urlRedirectionXmlResourceName = "SAP.VE.FileTransfer.Schemas.UrlRedirection.xsd";

      /// <summary>
      /// Maps the settings namespace to the embedded schema resource name that is passed to
      /// XmlValidator.
      /// </summary>
      private static readonly Dictionary<string, string> _namespaceTable = new Dictionary<string, string>()
      {
        { NS.UrlRedirection, _urlRedirectionXmlResourceName },
      };

      public XmlFileUrlRedirectionReader()
      {
        XDocument doc = null;
        try
        {
          // DTDs are ignored and no resolver is set, so no DTD or external entity is fetched while
          // loading.
          var readerSettings = new System.Xml.XmlReaderSettings
          {
            IgnoreWhitespace = true,
            DtdProcessing = System.Xml.DtdProcessing.Ignore,
            XmlResolver = null
          };
          using (var reader = System.Xml.XmlReader.Create(_urlRedirectionSettingsXmlLocation, readerSettings))
          {
            doc = XDocument.Load(reader);
          }
        }
        catch (System.Xml.XmlException e)
        {
          Logger.Write(LogSeverity.Error, _thisClassName, string.Format("Failed to load URL redirection settings from file '{0}': {1}", _urlRedirectionSettingsXmlLocation, e.Message));
          return;
        }
        catch (IOException e)
        {
          // A missing file or folder is an expected case and is logged only as info. Either way
          // the defaults remain: protection on, empty whitelist.
          if (e is DirectoryNotFoundException || e is FileNotFoundException)
          {
            Logger.Write(LogSeverity.Info, _thisClassName, string.Format("URL redirection settings file '{0}' not found.", _urlRedirectionSettingsXmlLocation));
          }
          else
          {
            Logger.Write(LogSeverity.Error, _thisClassName, string.Format("Failed to load URL redirection settings from file '{0}': {1}", _urlRedirectionSettingsXmlLocation, e.Message));
          }
          return;
        }

        string validationErrorMessage;
        // A document that fails validation is discarded entirely, keeping the defaults.
        if (!new XmlValidator(XName.Get(E.UrlRedirectionPolicy, NS.UrlRedirection), _namespaceTable).Validate(doc, out validationErrorMessage))
        {
          Logger.Write(LogSeverity.Error, _thisClassName, string.Format("Failed to load URL redirection settings from file '{0}': {1}", _urlRedirectionSettingsXmlLocation, validationErrorMessage));
          return;
        }

        // Assume we have a valid file with a root URLRedirectionPolicy element now.
        Logger.Write(LogSeverity.Info, _thisClassName, string.Format("URL redirection settings defined in xml file '{0}'.", _urlRedirectionSettingsXmlLocation));
        var whiteListElement = doc.Root.Element(XName.Get(E.Whitelist, NS.UrlRedirection));
        // UrlProtection="true" keeps protection on and leads to reading the Domain entries;
        // "false" allows any redirect.
        AllowAnyUrlRedirection = !((bool)whiteListElement.Attribute(A.UrlProtection));
        if (!AllowAnyUrlRedirection)
        {
          // Evaluate whitelist.
          var domainElements = whiteListElement.Elements(XName.Get(E.Domain, NS.UrlRedirection));
          // Domain texts are trimmed, and blank entries are skipped before being added as
          // patterns.
          var validWhitelistValues = (from domainElement in domainElements where domainElement.Value != null select domainElement.Value.Trim() into trimmedValue where trimmedValue != string.Empty select trimmedValue).ToArray();
          DomainWhitelist.AddRange(validWhitelistValues);
        }
      }
    }
  }
}
