namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>The back-end system a session runs on.</summary>
    public class SystemInfoData
    {
        public SystemInfoData()
        {
        }

        public SystemInfoData(string client, string systemId, string language, string user, string sessionNr)
        {
            Client = client;
            SystemId = systemId;
            Language = language;
            User = user;
            SessionNr = sessionNr;
        }

        public string SystemId { get; set; }

        public string Client { get; set; }

        public string User { get; set; }

        public string Language { get; set; }

        public string SessionNr { get; set; }

        public override bool Equals(object obj) =>
            obj is SystemInfoData other && other.SystemId == SystemId && other.Client == Client && other.User == User &&
            other.Language == Language && other.SessionNr == SessionNr;

        public override int GetHashCode() => (SystemId + "/" + Client + "/" + User + "/" + SessionNr).GetHashCode();

        public override string ToString() => SystemId + "/" + Client + " " + User + " " + Language + " #" + SessionNr;
    }

    /// <summary>The tag of a field of a GUI screen: where it is (program, screen, script id) and what it shows.</summary>
    public partial class SapGuiTagData
    {
        /// <summary>How long a tag holds: for the current screen only, or for good.</summary>
        public enum LifetimeT
        {
            TEMPORARY,
            STATIC,
        }

        public SapGuiTagData()
        {
        }

        public SapGuiTagData(string programName, string screenNumber, string tagId, string scriptId, bool customerTag, LifetimeT lifetime)
        {
            ProgramName = programName;
            ScreenNumber = screenNumber;
            TagId = tagId;
            ScriptId = scriptId;
            CustomerTag = customerTag;
            Lifetime = lifetime;
        }

        public string TagId { get; set; }

        public string ScriptId { get; set; }

        public string ProgramName { get; set; }

        public string ScreenNumber { get; set; }

        public string DataElement { get; set; }

        /// <summary>True for a tag the customer defined (not one of the back end's own).</summary>
        public bool CustomerTag { get; set; }

        public LifetimeT Lifetime { get; set; }
    }

    /// <summary>A field value converted by the back end, with the tag of its field.</summary>
    public class ConvertedFieldData
    {
        public string TagId { get; set; }

        public string InternalValue { get; set; }
    }
}
