using System.IO;
using System.Text;
using System.Xml;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Speziellen Writer bereitstellen, der keine XML Start-Dokument-Header
    /// generiert. Zusätzlich werden die Standard-Namespaces (xsd, xsi) im
    /// Wurzelknoten unterdrückt.
    /// <para>
    /// https://stackoverflow.com/questions/804383/xmlserializer-hide-default-namespaces
    /// </para>
    /// </summary>
    public class XmlFragmentWriter : XmlTextWriter
    {
        private bool _skip = false;

        public XmlFragmentWriter(TextWriter w) : base(w) { }

        public XmlFragmentWriter(Stream w, Encoding encoding) : base(w, encoding) { }

        public XmlFragmentWriter(string filename, Encoding encoding) : base(new FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.None), encoding) { }

        public override void WriteStartAttribute(string prefix, string localName, string ns)
        {
            // Skip the namespace declarations for xsd and xsi
            if (prefix == "xmlns" && (localName == "xsd" || localName == "xsi"))
                _skip = true;
            else
                base.WriteStartAttribute(prefix, localName, ns);
        }

        public override void WriteString(string text)
        {
            if (_skip)
                return;

            base.WriteString(text);
        }

        public override void WriteEndAttribute()
        {
            if (_skip)
                _skip = false;
            else
                base.WriteEndAttribute();
        }

        public override void WriteStartDocument() { }
    }
}
