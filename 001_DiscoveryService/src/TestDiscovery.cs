using System.ComponentModel;
using System.Web;
using System.Web.Services;

namespace DiscoveryService {
    /// <summary>
    /// Serves one fixed Discovery packet listing two research tools; nothing in the response
    /// depends on the request.
    /// </summary>
    public class TestDiscovery : System.Web.Services.WebService {

        /// <summary>
        /// registrationXml is never read, so any value, including null or empty, yields the same
        /// packet.
        /// </summary>
        [WebMethod]
        public string Discovery(string registrationXml) {
            // The Discovery service must return a Discovery XML packet to the client
            // (see Discovery Service documentation)

            System.Text.StringBuilder output = new System.Text.StringBuilder();
            output.Append("<?xml version='1.0'?>");
            // Every element below is unqualified and so falls in this default namespace; changing
            // it detaches all of them.
            output.Append("<Discovery xmlns='http://schemas.microsoft.com/Office/Research/2002/8/Discovery'>");

            // Add the "Toolkit: Search Results Depository" tool to the output
            // Modify the registration path to match the URL where you've deployed the toolkit...
            output.Append("<Research autoInstall='false'>");
            // Each tool's Id must stay unique within the packet, so a copied tool block needs a
            // new GUID here.
            output.Append("<Id>{80B86BFF-5A43-4ACB-B283-611CCFD075E0}</Id>");
            output.Append("<Name>Toolkit: Search Results Depository</Name>");
            // Until the placeholder text is replaced, the client receives that literal text as the
            // path.
            output.Append("<RegistrationPath>");
            //   Modify the path to match where you have deployed the toolkit
            output.Append("*******ADD THE URL TO THE TOOLKIT SERVICE HERE*******");
            output.Append("</RegistrationPath>");
            output.Append("<Description>Tool that allows you to simulate returning an arbitrary XML packet as a response.</Description>");
            output.Append("</Research>");

            // Add the "Query Viewer" tool to the output
            // Modify the registration path to match the URL where you've deployed the toolkit...
            output.Append("<Research autoInstall='false'>");
            output.Append("<Id>{A8409ACD-D391-4757-A1C9-5C5DFED0CE3E}</Id>");
            output.Append("<Name>Query Viewer</Name>");
            output.Append("<RegistrationPath>");
            //   Modify the path to match where you have deployed the toolkit
            output.Append("*******ADD THE URL TO THE QUERY VIEWER SERVICE HERE*******");
            output.Append("</RegistrationPath>");
            output.Append("<Description>Tool that allows you to view the query XML the client sends to the server.</Description>");
            output.Append("</Research>");


            // (you can add as many as you like, just remember to generate a new Tool ID and change the registration path for each)
            
            output.Append("</Discovery>");
            // Appends are strictly nested open/close pairs; reordering or dropping one produces
            // malformed XML.
            return output.ToString();
        }
	}
}
