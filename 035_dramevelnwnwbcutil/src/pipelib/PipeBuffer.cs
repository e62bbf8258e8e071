using System.IO;

namespace dramevel.nw.nwbc.pipelib.NamedPipes
{
    /// <summary>
    /// The raw bytes of one pipe message: written when a message is built or read from a pipe, sent as a whole.
    /// </summary>
    public class PipeBuffer : MemoryStream
    {
    }
}
