using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors
{
	/// <summary>
	/// Attached bool stored on a MenuItem. It defaults to true, so an item that never sets it reads
	/// as recognising access keys.
	/// </summary>
	public static class MenuItemBehavior
	{
		public static bool GetRecognizeAccessKey(MenuItem obj)
		{
			return (bool)obj.GetValue(RecognizeAccessKeyProperty);
		}

		public static void SetRecognizeAccessKey(MenuItem obj, bool value)
		{
			obj.SetValue(RecognizeAccessKeyProperty, value);
		}

		// Using a DependencyProperty as the backing store for RecognizeAccessKeyProperty.  This enables animation, styling, binding, etc...
		public static readonly DependencyProperty RecognizeAccessKeyProperty =
			DependencyProperty.RegisterAttached("RecognizeAccessKey", typeof(bool), typeof(MenuItemBehavior), new UIPropertyMetadata(true));
	}
}
