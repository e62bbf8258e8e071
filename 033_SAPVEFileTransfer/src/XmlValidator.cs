/*
 * Checks an XDocument in two steps. First the root element must have the expected name; then the
 * document is validated against schemas loaded from this assembly's embedded resources, one for
 * each target namespace. Only the first error-severity message is kept, and warnings are ignored.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;

namespace SAP.VE.FileTransfer
{
  /// <summary>
  /// Validates a document against the schemas embedded in this assembly.
  /// </summary>
  internal sealed class XmlValidator
  {
    private readonly XName _rootName;
    private readonly Dictionary<string, string> _schemaResourcesByNamespace;

    /// <param name="rootName">The root element the document must have.</param>
    /// <param name="schemaResourcesByNamespace">Target namespace to embedded schema resource name.</param>
    public XmlValidator(XName rootName, Dictionary<string, string> schemaResourcesByNamespace)
    {
      _rootName = rootName;
      _schemaResourcesByNamespace = schemaResourcesByNamespace;
    }

    public bool Validate(XDocument document, out string errorMessage)
    {
      if (document.Root == null || document.Root.Name != _rootName)
      {
        errorMessage = string.Format("The root element is not '{0}'.", _rootName);
        return false;
      }

      // The schema set is rebuilt from the resources on every call.
      var schemas = new XmlSchemaSet();
      foreach (var entry in _schemaResourcesByNamespace)
      {
        using (var stream = typeof(XmlValidator).Assembly.GetManifestResourceStream(entry.Value))
        using (var reader = XmlReader.Create(stream))
        {
          schemas.Add(entry.Key, reader);
        }
      }

      string firstError = null;
      // Validation continues past the first error; later messages are dropped, so errorMessage
      // reports the earliest one.
      document.Validate(schemas, (sender, e) =>
      {
        if (e.Severity == XmlSeverityType.Error && firstError == null)
          firstError = e.Message;
      });
      // When the document is valid, errorMessage is null.
      errorMessage = firstError;
      return firstError == null;
    }
  }
}
