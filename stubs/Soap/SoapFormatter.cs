// Stand-in of the .NET Framework's SoapFormatter (System.Runtime.Serialization.Formatters.Soap), for the
// cancellation records that the program keeps as text (clsAnnulation.ToXML/FromXML): Mono's own SOAP formatter
// writes a DateTime but can't read it back. The object graph is written by the runtime's BinaryFormatter, base64
// in a SOAP envelope; reading stops at the envelope's end, so the padding after it (the program stores the whole
// MemoryStream buffer) is left alone.
using System.IO;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;
using System.Xml;

namespace System.Runtime.Serialization.Formatters.Soap
{
    public sealed class SoapFormatter : IRemotingFormatter
    {
        private const string Env = "http://schemas.xmlsoap.org/soap/envelope/";

        public ISurrogateSelector SurrogateSelector { get; set; }
        public SerializationBinder Binder { get; set; }
        public StreamingContext Context { get; set; } = new StreamingContext(StreamingContextStates.All);
        public FormatterTypeStyle TypeFormat { get; set; } = FormatterTypeStyle.TypesWhenNeeded;

        private BinaryFormatter Binary() { return new BinaryFormatter(SurrogateSelector, Context) { Binder = Binder }; }

        public void Serialize(Stream serializationStream, object graph) { Serialize(serializationStream, graph, null); }

        public void Serialize(Stream serializationStream, object graph, Header[] headers)
        {
            var bin = new MemoryStream();
            Binary().Serialize(bin, graph);
            using (var w = XmlWriter.Create(serializationStream, new XmlWriterSettings { Encoding = new UTF8Encoding(false), CloseOutput = false }))
            {
                w.WriteStartElement("SOAP-ENV", "Envelope", Env);
                w.WriteStartElement("SOAP-ENV", "Body", Env);
                w.WriteStartElement("graph");
                w.WriteAttributeString("type", graph == null ? "" : graph.GetType().AssemblyQualifiedName);
                w.WriteBase64(bin.GetBuffer(), 0, (int)bin.Length);
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
            }
        }

        public object Deserialize(Stream serializationStream) { return Deserialize(serializationStream, null); }

        public object Deserialize(Stream serializationStream, HeaderHandler handler)
        {
            using (var r = XmlReader.Create(serializationStream, new XmlReaderSettings { CloseInput = false, ConformanceLevel = ConformanceLevel.Fragment }))
            {
                if (!r.ReadToFollowing("graph")) throw new SerializationException("No SOAP body to read.");
                var bytes = Convert.FromBase64String(r.ReadElementContentAsString());
                return Binary().Deserialize(new MemoryStream(bytes));
            }
        }
    }
}
