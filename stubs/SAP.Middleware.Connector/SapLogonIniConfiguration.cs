// Stand-in for the RFC connector library (SAP.Middleware.Connector): the logon landscape reader. It reads
// the landscape file named by the environment variable SAPLOGON_LSXML_FILE, a plain XML file:
//   <Landscape><Services><Service name="Entry name" SYSID="ABC" ASHOST="host" SYSNR="00" .../></Services></Landscape>
// Each Service is one entry; every attribute but "name" is a connection parameter of that name.
using System;
using System.Linq;
using System.Xml;

namespace SAP.Middleware.Connector
{
    public class SapLogonIniConfiguration
    {
        readonly XmlDocument document;

        SapLogonIniConfiguration(XmlDocument document) => this.document = document;

        public static SapLogonIniConfiguration Create()
        {
            var path = Environment.GetEnvironmentVariable("SAPLOGON_LSXML_FILE");
            if (string.IsNullOrEmpty(path)) throw new RfcInvalidStateException("SAPLOGON_LSXML_FILE names no landscape file.");
            var doc = new XmlDocument();
            doc.Load(path);
            return new SapLogonIniConfiguration(doc);
        }

        XmlElement[] Services => document.SelectNodes("Landscape/Services/Service").Cast<XmlElement>().ToArray();

        public string[] GetEntries() => Services.Select(s => s.GetAttribute("name")).ToArray();

        public RfcConfigParameters GetParameters(string entry)
        {
            var service = Services.FirstOrDefault(s => s.GetAttribute("name") == entry);
            if (service == null) throw new RfcInvalidParameterException("The landscape has no entry " + entry + ".");
            var result = new RfcConfigParameters { [RfcConfigParameters.Name] = entry };
            foreach (XmlAttribute a in service.Attributes)
                if (a.Name != "name") result[a.Name] = a.Value;
            return result;
        }
    }
}
