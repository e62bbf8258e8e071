/*
 * Checks that CommandParameter<string>.Cast returns the same object when it is given an instance
 * of a derived parameter class.
 */
using dramevel.nw.nwbc.core.implementation.MVVM;
using Xunit;

namespace NwbcCore.Tests
{
    public class MvvmTests
    {
        private class TextParameter : CommandParameter<string>
        {
            public TextParameter(string text) : base(text)
            {
            }
        }

        [Fact]
        public void CastReturnsAContainerOfItsOwnType()
        {
            var parameter = new TextParameter("tab");

            Assert.Same(parameter, CommandParameter<string>.Cast(parameter));
        }
    }
}
