using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;

using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.pipelib.NamedPipes
{
    /// <summary>
    /// A message sent over a pipe: UTF-16 XML of the form
    /// &lt;NS:Command name=".."&gt;&lt;NS:params&gt;&lt;NS:param name=".."&gt;value&lt;/NS:param&gt;..
    /// (NS is the prefix set by <see cref="Config.SetGlobalXML_NS"/>). After <see cref="Parse"/> the parameter
    /// values can be read by name; booleans travel as 1/0.
    /// </summary>
    public class PipeMessage : PipeBuffer
    {
        private readonly Dictionary<string, string> _params = new Dictionary<string, string>();
        private string _currentParam;
        private StringBuilder _currentValue;

        /// <summary>Set once an answer to this message has been written to the pipe.</summary>
        public bool WasAnswered { get; set; }

        public void TraceVerbose(string prefix)
        {
            Log.Verbose(prefix, ": ", Encoding.Unicode.GetString(GetBuffer(), 0, (int)Length));
        }

        /// <summary>
        /// Reads the XML held in the buffer, calls <see cref="StartElement"/> for every element and collects the
        /// parameters; parameters of an earlier parse are dropped. Malformed XML throws XmlException.
        /// </summary>
        public void Parse()
        {
            _params.Clear();
            _currentParam = null;
            string xml = Encoding.Unicode.GetString(GetBuffer(), 0, (int)Length);
            using (XmlReader reader = XmlReader.Create(new StringReader(xml)))
            {
                while (reader.Read())
                {
                    switch (reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            var attributes = new Dictionary<string, string>();
                            bool isEmpty = reader.IsEmptyElement;
                            string ns = reader.NamespaceURI, localName = reader.LocalName, qName = reader.Name;
                            while (reader.MoveToNextAttribute())
                            {
                                attributes[reader.Name] = reader.Value;
                            }
                            StartElement(ns, localName, qName, attributes);
                            if (isEmpty)
                            {
                                EndParam();
                            }
                            break;
                        case XmlNodeType.Text:
                        case XmlNodeType.CDATA:
                        case XmlNodeType.Whitespace:
                        case XmlNodeType.SignificantWhitespace:
                            if (_currentParam != null)
                            {
                                _currentValue.Append(reader.Value);
                            }
                            break;
                        case XmlNodeType.EndElement:
                            EndParam();
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Called by <see cref="Parse"/> for each element; the base implementation starts collecting the value of
        /// a param element. Overrides must call it to keep the parameters.
        /// </summary>
        protected virtual void StartElement(string namespaceUri, string sName, string qName, Dictionary<string, string> attributes)
        {
            string name;
            if (qName == Config.Qualify("param") && attributes.TryGetValue("name", out name))
            {
                _currentParam = name;
                _currentValue = new StringBuilder();
            }
        }

        private void EndParam()
        {
            if (_currentParam != null)
            {
                _params[_currentParam] = _currentValue.ToString();
                _currentParam = null;
            }
        }

        public bool ContainsParameter(string name)
        {
            return _params.ContainsKey(name);
        }

        public Dictionary<string, string>.Enumerator GetParameterEnumerator()
        {
            return _params.GetEnumerator();
        }

        /// <summary>
        /// The GetParameterValue overloads return false, and the type's default, when the parameter is missing or
        /// its text does not convert to the type.
        /// </summary>
        public bool GetParameterValue(string name, out string value)
        {
            return _params.TryGetValue(name, out value);
        }

        public bool GetParameterValue(string name, out int value)
        {
            string text;
            value = 0;
            return GetParameterValue(name, out text) && int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out value);
        }

        public bool GetParameterValue(string name, out uint value)
        {
            string text;
            value = 0;
            return GetParameterValue(name, out text) && uint.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out value);
        }

        /// <summary>Doubles are written in the current culture, so they are read in it too.</summary>
        public bool GetParameterValue(string name, out double value)
        {
            string text;
            value = 0;
            return GetParameterValue(name, out text) && double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out value);
        }

        public bool GetParameterValue(string name, out bool value)
        {
            string text;
            value = false;
            if (!GetParameterValue(name, out text))
            {
                return false;
            }
            text = text.Trim();
            if (text == "1" || text == "0")
            {
                value = text == "1";
                return true;
            }
            return bool.TryParse(text, out value);
        }

        public bool GetParameterValue(string name, out IntPtr value)
        {
            string text;
            long number;
            value = IntPtr.Zero;
            if (GetParameterValue(name, out text) && long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out number))
            {
                value = new IntPtr(number);
                return true;
            }
            return false;
        }
    }

    /// <summary>A message whose parameters are read after parsing.</summary>
    public class ParamPipeMessage : PipeMessage
    {
    }

    /// <summary>A message that carries a result (a command or its answer).</summary>
    public class PipeResultMessage : ParamPipeMessage
    {
    }

    /// <summary>The answer read back after a message was sent.</summary>
    public class PipeAnswer : PipeResultMessage
    {
    }
}
