/*
 * Flips the global STATUS_BAR_VISIBLE setting and checks that a live control follows it, while a
 * control disposed before the change keeps the old value. The finally block restores the setting
 * and disposes the live control, so later tests see the original state.
 */
using System.Drawing;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.canvas.sapgui;
using Xunit;

namespace NwbcCore.Tests
{
    public class SapguiContainerControlTests
    {
        [Fact]
        public void OnlyALiveControlFollowsTheStatusBarSetting()
        {
            var config = NwbcConfig.INSTANCE;
            // The original value is read first, so it can be inverted for the check and restored
            // afterwards.
            bool old = (bool)config.GetSinglePropertyValue(CfgEnums.STATUS_BAR_VISIBLE);
            var live = new SapguiContainerControl(new Size(800, 600));
            var closed = new SapguiContainerControl(new Size(800, 600));
            closed.Dispose();
            try
            {
                config.SetSinglePropertyValue(CfgEnums.STATUS_BAR_VISIBLE, !old, true);

                Assert.Equal(!old, live.IsStatusBarVisible);
                Assert.Equal(old, closed.IsStatusBarVisible);
            }
            finally
            {
                config.SetSinglePropertyValue(CfgEnums.STATUS_BAR_VISIBLE, old, true);
                live.Dispose();
            }
        }
    }
}
