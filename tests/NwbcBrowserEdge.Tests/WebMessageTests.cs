/*
 * Checks that a web message arriving as a JSON string that itself holds JSON is unwrapped by
 * EdgeBrowserCtrl.JsonObject. Top-level attributes are read as plain values, and the nested
 * message object is returned as its raw JSON text, escapes intact.
 */
using System.Web.Script.Serialization;
using dramevel.nw.nwbc.browser.edge;
using Xunit;

namespace NwbcBrowserEdge.Tests
{
    public class WebMessageTests
    {
        [Fact]
        public void StringWebMessage_IsReadWithItsPayload()
        {
            // The page posts JSON.stringify(message.data), so the web message is a JSON string holding the message's JSON.
            string data = "{\"command\":\"post_windowproxy_message\",\"message\":{\"text\":\"say \\\"hi\\\"\",\"path\":\"C:\\\\temp\"},\"targetWindowName\":\"w1\"}";
            // Serialize wraps the JSON text in a second JSON string literal, giving the doubly
            // encoded form the object must unwrap.
            var obj = new EdgeBrowserCtrl.JsonObject(new JavaScriptSerializer().Serialize(data));

            Assert.Equal("post_windowproxy_message", obj.GetAttribute("command").FirstValue);
            Assert.Equal("w1", obj.GetAttribute("targetWindowName").FirstValue);
            Assert.Equal("{\"text\":\"say \\\"hi\\\"\",\"path\":\"C:\\\\temp\"}", obj.GetAttribute("message").Value);
        }
    }
}
