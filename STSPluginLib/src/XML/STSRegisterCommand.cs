/*
 * Registration request: the constructor's five arguments become attributes of one <register>
 * element, with protokoll written as an integer. XmlSerializer requires the parameterless
 * constructor to create the type.
 */
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    [XmlRoot("register")]
    public class STSRegisterCommand
    {
        public STSRegisterCommand() { }
        public STSRegisterCommand(string name, string autor, string version, int protokoll, string text)
        {
            Name = name;
            Autor = autor;
            Version = version;
            Protokoll = protokoll;
            Text = text;
        }

        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlAttribute("autor")]
        public string Autor { get; set; }

        [XmlAttribute("version")]
        public string Version { get; set; }

        [XmlAttribute("protokoll")]
        public int Protokoll { get; set; }

        [XmlAttribute("text")]
        public string Text { get; set; }
    }
}
