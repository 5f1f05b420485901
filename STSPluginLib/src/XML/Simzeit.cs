/*
 * Simulation time query: the request and the reply both carry a sender attribute, and the reply
 * adds zeit.
 */
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Simzeit (Anfrage)
    /// </summary>
    [XmlRoot("simzeit")]
    public class STSSimzeitCommand
    {
        public STSSimzeitCommand() { }
        public STSSimzeitCommand(string sender)
        {
            Sender = sender;
        }

        [XmlAttribute("sender")]
        public string Sender { get; set; }
    }

    /// <summary>
    /// Simzeit (Antwort)
    /// </summary>
    [XmlRoot("simzeit")]
    public class STSSimzeitResponse
    {
        [XmlAttribute("sender")]
        public string Sender { get; set; }

        /// <summary>
        /// Read as a 64-bit integer; a zeit that isn't an integer makes the whole reply deserialize
        /// to null.
        /// </summary>
        [XmlAttribute("zeit")]
        public long Zeit { get; set; }


        public override string ToString()
        {
            return $"STSSimzeitResponse [Sender = {Sender}, Zeit = {Zeit}]";
        }
    }
}
