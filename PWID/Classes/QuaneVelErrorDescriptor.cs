/*
 * Ties an error description to the descriptor it came from; both stay read-only after
 * construction.
 */
using System;
using PWID.Interfaces;

namespace PWID.Classes
{
    public class QuaneVelErrorDescriptor
    {
        /// <summary>
        /// Each instance gets a new GUID string here, assigned before the constructor body runs.
        /// </summary>
        public string Id { get; } = Guid.NewGuid().ToString();
        public IQuaneVelDescriptor Source { get; }
        public string Description { get; }

        public QuaneVelErrorDescriptor(IQuaneVelDescriptor source, string description)
        {
            Source = source;
            Description = description;
        }
    }
}
