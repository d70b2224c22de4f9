/*
 * Names one protocol by an id and a display name, both read-only.
 */
namespace PWID.Classes
{
    public class QuaneVelProtocol
    {
        public string Id { get; }
        public string Name { get; }

        public QuaneVelProtocol(string id, string name)
        {
            Id = id;
            Name = name;
        }
    }
}
