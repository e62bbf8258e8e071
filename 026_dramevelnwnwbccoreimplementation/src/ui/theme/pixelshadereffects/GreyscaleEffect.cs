using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace dramevel.nw.nwbc.core.implementation.ui.theme.pixelshadereffects
{
    /// <summary>
    /// GreyscaleEffect code behind
    /// </summary>
    public class GreyscaleEffect : ShaderEffect
    {
        public static readonly DependencyProperty InputProperty =
            RegisterPixelShaderSamplerProperty("Input", typeof(GreyscaleEffect), 0);
        /// <summary>
        /// Shared by every GreyscaleEffect instance.
        /// </summary>
        private static PixelShader pixelShader = new PixelShader();

        static GreyscaleEffect()
        {
            // Create and freeze the pixel shader object.
            pixelShader.UriSource = Global.MakePackUri("ui/theme/pixelshadereffects/Bytecode/Greyscale.ps");
            // Freezing makes the shared shader read-only and usable across threads; UriSource
            // cannot be changed afterwards.
            pixelShader.Freeze();
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public GreyscaleEffect()
        {
            this.PixelShader = pixelShader;
            // Pushes the sampler default to register 0 so the shader has input before Input is
            // ever set.
            UpdateShaderValue(InputProperty);
        }

        #region Public

        /// <summary>
        /// The Input property defines the source of the effect.
        /// </summary>
        public Brush Input
        {
            get
            {
                return ((Brush)GetValue(InputProperty));
            }
            set
            {
                SetValue(InputProperty, value);
            }
        }
        #endregion
    }
}
