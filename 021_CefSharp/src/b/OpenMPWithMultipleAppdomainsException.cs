/*
 * Declares a serializable exception with a parameterless constructor and the protected constructor
 * used for deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace b
{

    [Serializable()]
    class OpenMPWithMultipleAppdomainsException: Exception
    {
        protected OpenMPWithMultipleAppdomainsException(SerializationInfo info, StreamingContext context) : base(info, context) { }
        public OpenMPWithMultipleAppdomainsException() {}
    }
}
