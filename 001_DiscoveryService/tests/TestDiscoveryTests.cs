/*
 * Sends a SOAP Discovery request with an empty registrationXml to a locally served endpoint. It
 * then parses the XML packet carried as text inside DiscoveryResult and checks that its Research
 * entries name exactly two tools, in order.
 */
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Xml.Linq;
using Xunit;

namespace DiscoveryService.Tests {
    /// <summary>
    /// Calls the served TestDiscovery.asmx over SOAP, as a research client does.
    /// </summary>
    public class TestDiscoveryTests {
        static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        static readonly XNamespace Service = "http://tempuri.org/";
        static readonly XNamespace Discovery = "http://schemas.microsoft.com/Office/Research/2002/8/Discovery";

        [Fact]
        public void DiscoveryListsBothToolsWithTheirIds() {
            var envelope = new XElement(Soap + "Envelope", new XElement(Soap + "Body",
                new XElement(Service + "Discovery", new XElement(Service + "registrationXml", ""))));
            var request = new HttpRequestMessage(HttpMethod.Post, "http://127.0.0.1:8080/DiscoveryService/TestDiscovery.asmx") {
                Content = new StringContent(envelope.ToString(), Encoding.UTF8, "text/xml")
            };
            // SOAP 1.1 expects a quoted action URI here, naming the Discovery operation.
            request.Headers.Add("SOAPAction", "\"http://tempuri.org/Discovery\"");
            // Blocks synchronously, so the service must already be listening at that address.
            var response = new HttpClient().Send(request);
            var answer = XDocument.Parse(response.Content.ReadAsStringAsync().Result);

            // The result arrives as escaped text and is parsed a second time; Single fails unless
            // exactly one result exists.
            var packet = XDocument.Parse(answer.Descendants(Service + "DiscoveryResult").Single().Value);
            // A missing Id or Name casts to null and joins as empty text.
            var tools = packet.Root.Elements(Discovery + "Research")
                .Select(tool => (string)tool.Element(Discovery + "Id") + " " + (string)tool.Element(Discovery + "Name"));
            Assert.Equal(new[] {
                "{80B86BFF-5A43-4ACB-B283-611CCFD075E0} Toolkit: Search Results Depository",
                "{A8409ACD-D391-4757-A1C9-5C5DFED0CE3E} Query Viewer"
            }, tools);
        }
    }
}
