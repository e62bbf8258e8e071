/*
 * Checks that a launchpad's target mappings parse into string dictionaries keyed by mapping id,
 * and that the same JSON yields no applications.
 */
using System.Collections.Generic;
using dramevel.nw.nwbc.fioriruntime.core;
using Xunit;

namespace NwbcRuntime.Tests
{
    public class FioriTestPageTests
    {
        [Fact]
        public void TheTargetMappingsOfALaunchpadAreListedWithTheirIntent()
        {
            // Gui-run has no title or applicationType, so it tests how absent fields are handled.
            string json = "{\"client\":{\"targetMappings\":{" +
                          "\"Order-display\":{\"semanticObject\":\"Order\",\"action\":\"display\",\"title\":\"Orders\",\"applicationType\":\"SAPUI5\"," +
                          "\"signature\":{\"parameters\":{\"id\":{\"required\":true}}}}," +
                          "\"Gui-run\":{\"semanticObject\":\"Gui\",\"action\":\"run\",\"resolutionResult\":{\"systemAlias\":\"ERP\"}}}}}";

            Dictionary<string, Dictionary<string, string>> mappings = FioriTestPageService.INSTANCE.GetListOfTargetMappingsFromJson(json);

            // Assert.Equal compares sequences in order, so keys must come back in JSON order.
            Assert.Equal(new[] { "Order-display", "Gui-run" }, mappings.Keys);
            // The JSON field applicationType is expected under the key appType.
            Assert.Equal(("Orders", "Order", "display", "SAPUI5"),
                (mappings["Order-display"]["title"], mappings["Order-display"]["semanticObject"], mappings["Order-display"]["action"], mappings["Order-display"]["appType"]));
            // destination is taken from resolutionResult.systemAlias.
            Assert.Equal("ERP", mappings["Gui-run"]["destination"]);
            // A missing field leaves its key out rather than storing an empty value.
            Assert.False(mappings["Gui-run"].ContainsKey("title"));
            // The JSON holds only target mappings, so no applications are expected.
            Assert.Empty(FioriTestPageService.INSTANCE.GetListOfApplicationsFromJson(json));
        }
    }
}
