namespace dramevel.nw.nwbc.model.api.runtime
{
    public partial class SapGuiTagData
    {
        /// <summary>A tag whose value is converted after a data element (the tag check data use the logical system).</summary>
        public SapGuiTagData(string programName, string screenNumber, string tagId, string scriptId, bool customerTag, LifetimeT lifetime, string dataElement)
            : this(programName, screenNumber, tagId, scriptId, customerTag, lifetime)
        {
            DataElement = dataElement;
        }
    }
}
