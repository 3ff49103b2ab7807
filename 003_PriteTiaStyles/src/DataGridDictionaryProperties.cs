/*
 * Registers WPF attached properties that hold brushes, font settings, a height and a border, named
 * for a grid's header, rows and header gripper, so that styles or templates can read them from any
 * element that sets them. Each property lives in a public static field with a default value, and a
 * pair of static Get/Set accessors reads or writes it on the given object. Nothing here reacts to
 * a change. The only state besides the registrations is the two private gradient brushes that
 * serve as defaults.
 */
using System.Windows;
using System.Windows.Media;

namespace PriteTia.Styles
{
	/// <summary>
	/// Holds only static members. The Get/Set method names must match the registered names so that
	/// XAML can resolve attribute syntax such as DataGridDictionaryProperties.HeaderForeground on
	/// an element.
	/// </summary>
	public class DataGridDictionaryProperties
	{
		/// <summary>
		/// Header text brush, WhiteSmoke unless an element sets its own.
		/// </summary>
		public static readonly DependencyProperty HeaderForegroundProperty = DependencyProperty.RegisterAttached("HeaderForeground", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(Brushes.WhiteSmoke));

		/// <summary>
		/// When the element never set a value, GetValue returns the registered default, so this
		/// never yields null in that case. A null obj throws before any lookup.
		/// </summary>
		public static Brush GetHeaderForeground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.HeaderForegroundProperty);
		}

		public static void SetHeaderForeground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderForegroundProperty, value);
		}

		/// <summary>
		/// Header text brush for the hovered state, Aqua by default. Only a style or trigger that
		/// reads it gives it any effect.
		/// </summary>
		public static readonly DependencyProperty HeaderMouseOverForegroundProperty = DependencyProperty.RegisterAttached("HeaderMouseOverForeground", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(Brushes.Aqua));

		public static Brush GetHeaderMouseOverForeground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.HeaderMouseOverForegroundProperty);
		}

		public static void SetHeaderMouseOverForeground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderMouseOverForegroundProperty, value);
		}

		#region HeaderBackground DependencyProperty

		/// <summary>
		/// Default normal header fill. A static field initializer runs in textual order, so this
		/// must stay above HeaderBackgroundProperty; moved below, it would still be null at
		/// registration and the default would become null. Start (0,0) and end (0,1) are relative
		/// to the element's bounds and give a top-to-bottom gradient. It is MidnightBlue at both
		/// edges and lightest near the top, at 0.10.
		/// </summary>
		private static LinearGradientBrush _defaultHeaderBackground = new LinearGradientBrush(
			 new GradientStopCollection()
			 {
				 new GradientStop(Colors.MidnightBlue, 0.00),
				 new GradientStop(Color.FromRgb(32, 113, 188), 0.10),
				 new GradientStop(Color.FromRgb(16, 97, 172), 0.20),
				 new GradientStop(Color.FromRgb(0, 81, 156), 0.40),
				 new GradientStop(Color.FromRgb(0, 65,140), 0.95),
				 new GradientStop(Colors.MidnightBlue, 1.00),
			 },
			 new Point(0, 0), new Point(0, 1));

		/// <summary>
		/// Registered after _defaultHeaderBackground so that the brush already exists when passed
		/// as the default.
		/// </summary>
		public static readonly DependencyProperty HeaderBackgroundProperty = DependencyProperty.RegisterAttached("HeaderBackground", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(_defaultHeaderBackground));

		/// <summary>
		/// Hover fill. Each inner stop takes the color of the next-higher normal stop, so the
		/// header looks one step lighter. For example, at 0.20 it uses (32,113,188), the normal
		/// brush's 0.10 color, and at 0.95 it uses (0,81,156), the normal 0.40 color. Like the
		/// normal brush, it must be declared above its property field.
		/// </summary>
		private static LinearGradientBrush _defaultHeaderMouseOverBackground = new LinearGradientBrush(
			 new GradientStopCollection()
			 {
				 new GradientStop(Colors.MidnightBlue, 0.00),
				 new GradientStop(Color.FromRgb(48, 129, 204), 0.10),
				 new GradientStop(Color.FromRgb(32, 113, 188), 0.20),
				 new GradientStop(Color.FromRgb(16, 97, 172), 0.40),
				 new GradientStop(Color.FromRgb(0, 81, 156), 0.95),
				 new GradientStop(Colors.MidnightBlue, 1.00),
			 },
			 new Point(0, 0), new Point(0, 1));

		/// <summary>
		/// Default comes from _defaultHeaderMouseOverBackground, so the declaration order of that
		/// field matters here too.
		/// </summary>
		public static readonly DependencyProperty HeaderMouseOverBackgroundProperty = DependencyProperty.RegisterAttached("HeaderMouseOverBackground", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(_defaultHeaderMouseOverBackground));

		/// <summary>
		/// Returns the shared default gradient when unset, so every element without its own value
		/// gets the same brush instance.
		/// </summary>
		public static Brush GetHeaderBackground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.HeaderBackgroundProperty);
		}

		public static void SetHeaderBackground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderBackgroundProperty, value);
		}

		public static Brush GetHeaderMouseOverBackground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.HeaderMouseOverBackgroundProperty);
		}

		public static void SetHeaderMouseOverBackground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderMouseOverBackgroundProperty, value);
		}

		#endregion

		#region HeaderBorder DependencyProperty
		/// <summary>
		/// Gray header border, paired with the thickness below.
		/// </summary>
		public static readonly DependencyProperty HeaderBorderBrushProperty = DependencyProperty.RegisterAttached("HeaderBorderBrush", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(Brushes.Gray));
		/// <summary>
		/// Thickness takes left, top, right and bottom in that order, so (0,0,0,1) draws only a
		/// 1-unit line along the bottom edge.
		/// </summary>
		public static readonly DependencyProperty HeaderBorderThicknessProperty = DependencyProperty.RegisterAttached("HeaderBorderThickness", typeof(Thickness), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(new Thickness(0, 0, 0, 1)));

		public static Brush GetHeaderBorderBrush(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.HeaderBorderBrushProperty);
		}

		public static void SetHeaderBorderBrush(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderBorderBrushProperty, value);
		}

		public static Thickness GetHeaderBorderThickness(DependencyObject obj)
		{
			return (Thickness)obj.GetValue(DataGridDictionaryProperties.HeaderBorderThicknessProperty);
		}

		public static void SetHeaderBorderThickness(DependencyObject obj, Thickness value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderBorderThicknessProperty, value);
		}
		#endregion

		#region WHOLE HEADER DependencyProperty

		/// <summary>
		/// The default is cast to double because the property type is double. A boxed int 12 would
		/// not match the type, and registration would throw.
		/// </summary>
		public static readonly DependencyProperty HeaderFontSizeProperty = DependencyProperty.RegisterAttached("HeaderFontSize", typeof(double), typeof(DataGridDictionaryProperties), new UIPropertyMetadata((double)12));
		/// <summary>
		/// Bold header text unless an element overrides it.
		/// </summary>
		public static readonly DependencyProperty HeaderFontWeightProperty = DependencyProperty.RegisterAttached("HeaderFontWeight", typeof(FontWeight), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(FontWeights.Bold));
		/// <summary>
		/// A new FontFamily is created once here and shared as the default by every element that
		/// does not set its own.
		/// </summary>
		public static readonly DependencyProperty HeaderFontFamilyProperty = DependencyProperty.RegisterAttached("HeaderFontFamily", typeof(FontFamily), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(new FontFamily("Arial")));
		/// <summary>
		/// Also cast to double for the same type match. The default height is 20 units.
		/// </summary>
		public static readonly DependencyProperty HeaderHeightProperty = DependencyProperty.RegisterAttached("HeaderHeight", typeof(double), typeof(DataGridDictionaryProperties), new UIPropertyMetadata((double)20));

		/// <summary>
		/// Unboxes to double. This works because both the default and any value passed through
		/// SetHeaderFontSize are doubles.
		/// </summary>
		public static double GetHeaderFontSize(DependencyObject obj)
		{
			return (double)obj.GetValue(DataGridDictionaryProperties.HeaderFontSizeProperty);
		}

		public static void SetHeaderFontSize(DependencyObject obj, double value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderFontSizeProperty, value);
		}

		public static FontWeight GetHeaderFontWeight(DependencyObject obj)
		{
			return (FontWeight)obj.GetValue(DataGridDictionaryProperties.HeaderFontWeightProperty);
		}

		public static void SetHeaderFontWeight(DependencyObject obj, FontWeight value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderFontWeightProperty, value);
		}

		public static FontFamily GetHeaderFontFamily(DependencyObject obj)
		{
			return (FontFamily)obj.GetValue(DataGridDictionaryProperties.HeaderFontFamilyProperty);
		}

		public static void SetHeaderFontFamily(DependencyObject obj, FontFamily value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderFontFamilyProperty, value);
		}

		public static double GetHeaderHeight(DependencyObject obj)
		{
			return (double)obj.GetValue(DataGridDictionaryProperties.HeaderHeightProperty);
		}

		public static void SetHeaderHeight(DependencyObject obj, double value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderHeightProperty, value);
		}

		#endregion

		#region ROWS DependencyProperty

		/// <summary>
		/// Row brush defaults: WhiteSmoke for normal rows, Silver on hover, AliceBlue for
		/// alternating rows, Gray for the selected background and White for selected text.
		/// </summary>
		public static readonly DependencyProperty RowBackgroundProperty = DependencyProperty.RegisterAttached("RowBackground", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(Brushes.WhiteSmoke));
		public static readonly DependencyProperty RowMouseOverBackgroundProperty = DependencyProperty.RegisterAttached("RowMouseOverBackground", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(Brushes.Silver));
		public static readonly DependencyProperty RowAlternatingBackgroundProperty = DependencyProperty.RegisterAttached("RowAlternatingBackground", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(Brushes.AliceBlue));
		public static readonly DependencyProperty RowSelectedBackgroundProperty = DependencyProperty.RegisterAttached("RowSelectedBackground", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(Brushes.Gray));
		public static readonly DependencyProperty RowSelectedForegroundProperty = DependencyProperty.RegisterAttached("RowSelectedForeground", typeof(Brush), typeof(DataGridDictionaryProperties), new UIPropertyMetadata(Brushes.White));

		/// <summary>
		/// These brushes only matter where a style binds to them.
		/// </summary>
		public static Brush GetRowBackground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.RowBackgroundProperty);
		}

		public static void SetRowBackground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.RowBackgroundProperty, value);
		}

		public static Brush GetRowMouseOverBackground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.RowMouseOverBackgroundProperty);
		}

		public static void SetRowMouseOverBackground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.RowMouseOverBackgroundProperty, value);
		}

		public static Brush GetRowAlternatingBackground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.RowAlternatingBackgroundProperty);
		}

		public static void SetRowAlternatingBackground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.RowAlternatingBackgroundProperty, value);
		}

		/// <summary>
		/// The selected background pairs with RowSelectedForeground, whose White default contrasts
		/// with the Gray background.
		/// </summary>
		public static Brush GetRowSelectedBackground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.RowSelectedBackgroundProperty);
		}

		public static void SetRowSelectedBackground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.RowSelectedBackgroundProperty, value);
		}

		public static Brush GetRowSelectedForeground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.RowSelectedForegroundProperty);
		}

		public static void SetRowSelectedForeground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.RowSelectedForegroundProperty, value);
		}
		#endregion

		#region HeaderGripperProperties

		/// <summary>
		/// Uses plain PropertyMetadata, unlike the UIPropertyMetadata used above. The Transparent
		/// default means the gripper area shows whatever is behind it until a value is set.
		/// </summary>
		public static readonly DependencyProperty HeaderGripperBackgroundProperty = DependencyProperty.RegisterAttached("HeaderGripperBackground", typeof(Brush), typeof(DataGridDictionaryProperties), new PropertyMetadata(Brushes.Transparent));

		public static Brush GetHeaderGripperBackground(DependencyObject obj)
		{
			return (Brush)obj.GetValue(DataGridDictionaryProperties.HeaderGripperBackgroundProperty);
		}

		/// <summary>
		/// Like every setter here, this stores the value on obj only, with no validation. A null
		/// brush is stored as given.
		/// </summary>
		public static void SetHeaderGripperBackground(DependencyObject obj, Brush value)
		{
			obj.SetValue(DataGridDictionaryProperties.HeaderGripperBackgroundProperty, value);
		}
		#endregion
	}

}
