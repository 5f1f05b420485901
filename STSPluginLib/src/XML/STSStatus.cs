/*
 * Status reply with a code attribute and the element's text. Ok is computed rather than
 * serialized, and is true only for codes 200 to 299, so 300 is not Ok.
 */
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Status (Antwort)
    /// </summary>
    [XmlRoot("status")]
    public class STSStatus
    {
        [XmlIgnore]
        public bool Ok => Code >= 200 && Code < 300;

        [XmlAttribute("code")]
        public int Code { get; set; }

        [XmlText]
        public string Text { get; set; }

        public override string ToString()
        {
            return $"STSStatus [Ok = {Ok}, Code = {Code}, Text = {Text}]";
        }
    }
}
