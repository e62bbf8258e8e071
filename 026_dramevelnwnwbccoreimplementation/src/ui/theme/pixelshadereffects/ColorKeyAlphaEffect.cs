using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

using System.ComponentModel;

namespace dramevel.nw.nwbc.core.implementation.ui.theme.pixelshadereffects
{
    /// <summary>
    /// ColorKeyAlpha
    /// </summary>
    public class ColorKeyAlphaEffect : ShaderEffect
    {
        /// <summary>
        /// Bound to sampler register 0. WPF fills it with the rendered element unless Input is set
        /// explicitly.
        /// </summary>
        public static readonly DependencyProperty InputProperty =
            RegisterPixelShaderSamplerProperty("Input", typeof(ColorKeyAlphaEffect), 0);
        /// <summary>
        /// One PixelShader instance is shared by every ColorKeyAlphaEffect. Its source is set once
        /// in the static constructor.
        /// </summary>
        private static PixelShader pixelShader = new PixelShader();

        static ColorKeyAlphaEffect()
        {
            // Create the pixel shader object.
            pixelShader.UriSource = Global.MakePackUri("ui/theme/pixelshadereffects/Bytecode/ColorKeyAlpha.ps");
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public ColorKeyAlphaEffect()
        {
            // Assign the pixel shader object created in the static constructor.
            this.PixelShader = pixelShader;

            // Update each DependencyProperty that's registered with a shader register.  This
            // is needed to ensure the shader gets sent the proper default value.
            UpdateShaderValue(InputProperty);
        }

        /// <summary>
        /// Brush to apply the effect to
        /// </summary>
        [Browsable(false)]
        public Brush Input
        {
            get { return (Brush) GetValue(InputProperty); }
            set { SetValue(InputProperty, value); }
        }
    }
}
