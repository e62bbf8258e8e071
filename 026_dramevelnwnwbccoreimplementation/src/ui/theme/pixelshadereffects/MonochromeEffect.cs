/*
 * Applies a compiled pixel shader loaded from Monochrome.ps to an element's rendered output, with
 * one color as the shader's parameter.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Media.Effects;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ui.theme.pixelshadereffects
{
    public class MonochromeEffect : ShaderEffect
    {

        /// <summary>
        /// FilterColor feeds shader constant register 0 and defaults to white;
        /// PixelShaderConstantCallback sends each change to the shader.
        /// </summary>
        public static readonly DependencyProperty FilterColorProperty = DependencyProperty.Register(
            "FilterColor"
            , typeof( Color )
            , typeof( MonochromeEffect )
            , new UIPropertyMetadata( Colors.White, PixelShaderConstantCallback( 0 ) ) );

        /// <summary>
        /// Input is bound to sampler register 0; left unset, WPF supplies the rendered element
        /// itself.
        /// </summary>
        public static readonly DependencyProperty InputProperty = RegisterPixelShaderSamplerProperty(
            "Input"
            , typeof( MonochromeEffect )
            , 0 );

        /// <summary>
        /// Loaded once by the static constructor and shared by every instance.
        /// </summary>
        static PixelShader pixelShader;

        static MonochromeEffect()
        {
            pixelShader = new PixelShader();
            pixelShader.UriSource = Global.MakePackUri( "ui/theme/pixelshadereffects/Bytecode/Monochrome.ps" );

        }

        public MonochromeEffect()
        {
            this.PixelShader = pixelShader;

            // Pushes both values to the shader once so the defaults reach it even if the
            // properties are never set.
            UpdateShaderValue( FilterColorProperty );
            UpdateShaderValue( InputProperty );
        }

        public Color FilterColor
        {
            get {
                return ( Color )GetValue( FilterColorProperty );
            }
            set {
                SetValue( FilterColorProperty, value );
            }
        }

        [Browsable( false )]
        public Brush Input
        {
            get
            {
                return ( Brush )GetValue( InputProperty );
            }
            set
            {
                SetValue( InputProperty, value );
            }
        }

    }
}
