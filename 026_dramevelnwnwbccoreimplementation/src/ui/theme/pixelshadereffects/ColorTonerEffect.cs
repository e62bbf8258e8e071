/*
 * Exposes a compiled pixel shader as a WPF ShaderEffect with an input brush and six double
 * parameters named for colour ratios, brightness, contrast and saturation. Input is bound to
 * sampler register 0. Each numeric property is bound to a shader constant register through
 * PixelShaderConstantCallback, so setting it pushes the new value to the shader. One PixelShader,
 * loaded from the assembly's packed bytecode via Global.MakePackUri, is shared by every instance.
 */
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

using System.ComponentModel;

namespace dramevel.nw.nwbc.core.implementation.ui.theme.pixelshadereffects
{
    /// <summary>
    /// ColorToner
    /// </summary>
    public class ColorTonerEffect : ShaderEffect
    {
        /// <summary>
        /// Sampler register 0; when the effect is set on an element and Input is left unset, WPF
        /// supplies the element's rendered image as the input.
        /// </summary>
        public static readonly DependencyProperty InputProperty =
            RegisterPixelShaderSamplerProperty("Input", typeof(ColorTonerEffect), 0);
        /// <summary>
        /// RedRatio feeds constant register c0 with default 1; the following properties take c1 to
        /// c5 in declaration order, so these numbers must match the registers the shader bytecode
        /// reads.
        /// </summary>
        public static readonly DependencyProperty RedRatioProperty =
            DependencyProperty.Register("RedRatio", typeof(double), typeof(ColorTonerEffect),
            new UIPropertyMetadata(((double)(1)), PixelShaderConstantCallback(0)));
        /// <summary>
        /// Green and blue default to 0.888 and 0.692 while red, brightness, contrast and saturation
        /// default to 1, so a new instance starts with unequal channel ratios.
        /// </summary>
        public static readonly DependencyProperty GreenRatioProperty =
            DependencyProperty.Register("GreenRatio", typeof(double), typeof(ColorTonerEffect),
            new UIPropertyMetadata(((double)(0.888)), PixelShaderConstantCallback(1)));
        public static readonly DependencyProperty BlueRatioProperty =
            DependencyProperty.Register("BlueRatio", typeof(double), typeof(ColorTonerEffect),
            new UIPropertyMetadata(((double)(0.692)), PixelShaderConstantCallback(2)));
        public static readonly DependencyProperty BrightnessProperty =
            DependencyProperty.Register("Brightness", typeof(double), typeof(ColorTonerEffect),
            new UIPropertyMetadata(((double)(1)), PixelShaderConstantCallback(3)));
        public static readonly DependencyProperty ContrastProperty =
            DependencyProperty.Register("Contrast", typeof(double), typeof(ColorTonerEffect),
            new UIPropertyMetadata(((double)(1)), PixelShaderConstantCallback(4)));
        public static readonly DependencyProperty SaturationProperty =
            DependencyProperty.Register("Saturation", typeof(double), typeof(ColorTonerEffect),
            new UIPropertyMetadata(((double)(1)), PixelShaderConstantCallback(5)));
        /// <summary>
        /// Static and shared by all instances; its UriSource is set once in the static constructor,
        /// which runs before any instance constructor assigns it.
        /// </summary>
        private static PixelShader pixelShader = new PixelShader();

        static ColorTonerEffect()
        {
            // Create the pixel shader object.
            pixelShader.UriSource = Global.MakePackUri("ui/theme/pixelshadereffects/Bytecode/ColorToner.ps");
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public ColorTonerEffect()
        {
            // Assign the pixel shader object created in the static constructor.
            this.PixelShader = pixelShader;

            // Update each DependencyProperty that's registered with a shader register.  This
            // is needed to ensure the shader gets sent the proper default value.
            UpdateShaderValue(InputProperty);
            // The metadata callbacks fire only when a value changes, so without these calls the
            // constant registers would never receive the defaults; each of the six constants is
            // pushed here.
            UpdateShaderValue(RedRatioProperty);
            UpdateShaderValue(GreenRatioProperty);
            UpdateShaderValue(BlueRatioProperty);
            UpdateShaderValue(BrightnessProperty);
            UpdateShaderValue(ContrastProperty);
            UpdateShaderValue(SaturationProperty);
        }

        /// <summary>
        /// Brush to apply the effect to
        /// </summary>
        [Browsable(false)]
        public Brush Input
        {
            // The CLR wrappers only forward to GetValue and SetValue; bindings, styles and
            // animations go through the dependency properties directly, so logic added to these
            // accessors would be bypassed.
            get { return (Brush) GetValue(InputProperty); }
            set { SetValue(InputProperty, value); }
        }

        /// <summary>
        /// Red Amount
        /// </summary>
        public double RedRatio
        {
            get { return (double) GetValue(RedRatioProperty); }
            set { SetValue(RedRatioProperty, value); }
        }

        /// <summary>
        /// Green Amount
        /// </summary>
        public double GreenRatio
        {
            get { return (double) GetValue(GreenRatioProperty); }
            set { SetValue(GreenRatioProperty, value); }
        }

        /// <summary>
        /// Blue Amount
        /// </summary>
        public double BlueRatio
        {
            get { return (double) GetValue(BlueRatioProperty); }
            set { SetValue(BlueRatioProperty, value); }
        }

        /// <summary>
        /// Brightness Amount
        /// </summary>
        public double Brightness
        {
            get { return (double) GetValue(BrightnessProperty); }
            set { SetValue(BrightnessProperty, value); }
        }

        /// <summary>
        /// Contrast Amount
        /// </summary>
        public double Contrast
        {
            get { return (double) GetValue(ContrastProperty); }
            set { SetValue(ContrastProperty, value); }
        }

        /// <summary>
        /// Saturation Amount
        /// </summary>
        public double Saturation
        {
            get { return (double) GetValue(SaturationProperty); }
            set { SetValue(SaturationProperty, value); }
        }
    }
}
