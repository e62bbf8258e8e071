/*
 * Applies the compiled ThemeColorShift.ps pixel shader with three numeric parameters, HueTarget,
 * SatShift and ValueShift, each wired to its own shader constant register. Unlike
 * MonochromeEffect, each instance builds its own PixelShader.
 */
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace dramevel.nw.nwbc.core.implementation.ui.theme.pixelshadereffects
{
    public class ThemeColorShiftEffect : ShaderEffect
    {

        /// <summary>
        /// Sampler register 0 receives the input; left unset, WPF uses the rendered element itself.
        /// </summary>
        public static readonly DependencyProperty InputProperty = RegisterPixelShaderSamplerProperty(
           "Input"
           , typeof( ThemeColorShiftEffect )
           , 0 );

        /// <summary>
        /// The three doubles map to constant registers 0, 1 and 2 in that order; each defaults to
        /// 0, and its callback resends the value to the shader on every change.
        /// </summary>
        public static readonly DependencyProperty HueTargetProperty = DependencyProperty.Register(
           "HueTarget"
           , typeof( double )
           , typeof( ThemeColorShiftEffect )
           , new UIPropertyMetadata( 00.0, PixelShaderConstantCallback( 0 ) ) );

        public static readonly DependencyProperty SatShiftProperty = DependencyProperty.Register(
           "SatShift"
           , typeof( double )
           , typeof( ThemeColorShiftEffect )
           , new UIPropertyMetadata( 00.0, PixelShaderConstantCallback( 1 ) ) );

        public static readonly DependencyProperty ValueShiftProperty = DependencyProperty.Register(
           "ValueShift"
           , typeof( double )
           , typeof( ThemeColorShiftEffect )
           , new UIPropertyMetadata( 00.0, PixelShaderConstantCallback( 2 ) ) );

        public ThemeColorShiftEffect()
        {
            // A new PixelShader is created per instance, so each effect sets the bytecode pack URI
            // again on construction.
            PixelShader paintShader = new PixelShader();
            paintShader.UriSource = Global.MakePackUri( "ui/theme/pixelshadereffects/Bytecode/ThemeColorShift.ps" );
            this.PixelShader = paintShader;

            // All four values are sent once here so the shader starts with the defaults even if no
            // property is ever set.
            UpdateShaderValue( InputProperty );
            UpdateShaderValue( HueTargetProperty );
            UpdateShaderValue( SatShiftProperty );
            UpdateShaderValue( ValueShiftProperty );
        }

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

        /// <summary>
        /// Each property is a typed wrapper over its dependency property, so a value set through a
        /// binding or style on the registered property reaches the shader the same way as one set
        /// here.
        /// </summary>
        public double HueTarget
        {
            get {
                return ( double )GetValue( HueTargetProperty );
            }
            set {
                SetValue( HueTargetProperty, value );
            }
        }

        public double SatShift
        {
            get {
                return ( double )GetValue( SatShiftProperty );
            }
            set {
                SetValue( SatShiftProperty, value );
            }
        }

        public double ValueShift
        {
            get {
                return ( double )GetValue( ValueShiftProperty );
            }
            set {
                SetValue( ValueShiftProperty, value );
            }
        }
    }
}
