/*
 * Declares attached dependency properties that let any DependencyObject carry dialog settings:
 * corner radii, brushes, an effect, title bar text, image, sizes and margins, close button images,
 * a bitmap scaling mode, a close flag and a close command. The class keeps no instance state. Each
 * property is a static registration plus a static Get/Set pair that only forwards to GetValue and
 * SetValue on the object passed in. Values live in each object's own property store, and an object
 * that never sets one reads the default from its metadata. Besides the registrations, the only
 * shared field is the gradient brush used as the default for both title bar backgrounds, and it
 * must exist before those two registrations run.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Effects;


namespace PriteTia.Styles
{
    /// <summary>
    /// Every member is static, so the class serves as the owner type named in each RegisterAttached
    /// call. XAML uses that owner in attribute syntax such as
    /// prefix:DialogControlDictionaryProperties.DialogCornerRadius.
    /// </summary>
    public class DialogControlDictionaryProperties
    {
       

        #region DialogCornerRadius

        /// <summary>
        /// The name string given to RegisterAttached must match the suffix of the static
        /// GetDialogCornerRadius and SetDialogCornerRadius methods, because XAML finds the
        /// accessors by that name. Renaming one without the other breaks use from markup. The
        /// default CornerRadius(0) gives square corners on all four sides.
        /// </summary>
        public static readonly DependencyProperty DialogCornerRadiusProperty =
            DependencyProperty.RegisterAttached("DialogCornerRadius", typeof(CornerRadius),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(new CornerRadius(0)));

        /// <summary>
        /// A null obj throws NullReferenceException. The unboxing cast cannot fail, because the
        /// store only accepts a CornerRadius for this property and otherwise falls back to the
        /// CornerRadius default.
        /// </summary>
        public static CornerRadius GetDialogCornerRadius(DependencyObject obj)
        {
            return (CornerRadius)obj.GetValue(DialogCornerRadiusProperty);
        }

        public static void SetDialogCornerRadius(DependencyObject obj, CornerRadius value)
        {
            // A local value set here overrides the metadata default only on this obj; every other
            // object still reads CornerRadius(0).
            obj.SetValue(DialogCornerRadiusProperty, value);
        }
        #endregion
        #region DialogBorderBrush

        /// <summary>
        /// Brushes.SteelBlue is a frozen predefined brush, so every object that leaves this unset
        /// reads that same instance.
        /// </summary>
        public static readonly DependencyProperty DialogBorderBrushProperty =
            DependencyProperty.RegisterAttached("DialogBorderBrush", typeof(Brush),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(Brushes.SteelBlue));

        public static Brush GetDialogBorderBrush(DependencyObject obj)
        {
            // An explicit SetDialogBorderBrush(obj, null) stores null, and this getter then
            // returns null rather than the SteelBlue default.
            return (Brush)obj.GetValue(DialogBorderBrushProperty);
        }

        public static void SetDialogBorderBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(DialogBorderBrushProperty, value);
        }

        #endregion

        #region DialogTitleBarCornerRadiusProperty

        /// <summary>
        /// This is kept apart from DialogCornerRadius, so the title bar can hold its own radius.
        /// For example, CornerRadius(5,5,0,0) rounds only the top-left and top-right corners, since
        /// the order is top-left, top-right, bottom-right, bottom-left.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarCornerRadiusProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarCornerRadius", typeof(CornerRadius),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(new CornerRadius(0)));

        public static CornerRadius GetDialogTitleBarCornerRadius(DependencyObject obj)
        {
            return (CornerRadius)obj.GetValue(DialogTitleBarCornerRadiusProperty);
        }

        public static void SetDialogTitleBarCornerRadius(DependencyObject obj, CornerRadius value)
        {
            obj.SetValue(DialogTitleBarCornerRadiusProperty, value);
        }

        #endregion

        #region DialogTitleBarBackground

        /// <summary>
        /// Static field initializers run in textual order, so this field must stay above the two
        /// registrations that use it as a default. If it were moved below them, it would still be
        /// null when they run and both defaults would be null. The gradient runs from relative
        /// point (0,0) to (0,1), top to bottom. Its stops sit at offsets 0, 0.2, 0.4 and 1.0. Each
        /// RGB channel drops by exactly 16 from one stop to the next (red 32, 16, 0, 0 apart from
        /// the last, which stays at 0), and the final blend spans the lower 60% of the height.
        /// </summary>
        private static LinearGradientBrush _defaultBrush = new LinearGradientBrush(new GradientStopCollection()
        { new GradientStop( Color.FromRgb(32,113,188),0.0),
        new GradientStop( Color.FromRgb(16,97,172), 0.2),
        new GradientStop( Color.FromRgb(0,81,156), 0.4),
        new GradientStop(Color.FromRgb(0,65,140), 1.0)},
        new Point(0d,0d), new Point(0d, 1d));

        /// <summary>
        /// Uses the single _defaultBrush instance as its default, so every object that leaves this
        /// unset reads that one brush object.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarBackgroundProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarBackground", typeof(Brush),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(_defaultBrush));

        public static Brush GetDialogTitleBarBackground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(DialogTitleBarBackgroundProperty);
        }

        public static void SetDialogTitleBarBackground(DependencyObject obj, Brush value)
        {
            obj.SetValue(DialogTitleBarBackgroundProperty, value);
        }

        #endregion

        #region DialogTitleBarMouseOverBackground

        /// <summary>
        /// This shares the same _defaultBrush instance with DialogTitleBarBackground, so unless
        /// this property is set, the hovered title bar reads exactly the same brush as the normal
        /// one. FrameworkPropertyMetadata is given no option flags here, so it adds no layout,
        /// render or inheritance behaviour beyond the default value.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarMouseOverBackgroundProperty =
             DependencyProperty.RegisterAttached("DialogTitleBarMouseOverBackground", typeof(Brush),
             typeof(DialogControlDictionaryProperties),
             new FrameworkPropertyMetadata(_defaultBrush));

        public static Brush GetDialogTitleBarMouseOverBackground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(DialogTitleBarMouseOverBackgroundProperty);
        }

        public static void SetDialogTitleBarMouseOverBackground(DependencyObject obj, Brush value)
        {
            obj.SetValue(DialogTitleBarMouseOverBackgroundProperty, value);
        }

        #endregion

        #region DialogEffect

        /// <summary>
        /// The default is null, so an object carries no effect until one is set on it directly or
        /// through a style setter.
        /// </summary>
        public static readonly DependencyProperty DialogEffectProperty =
            DependencyProperty.RegisterAttached("DialogEffect", typeof(Effect),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(null));

        public static Effect GetDialogEffect(DependencyObject obj)
        {
            return (Effect)obj.GetValue(DialogEffectProperty);
        }

        public static void SetDialogEffect(DependencyObject obj, Effect value)
        {
            obj.SetValue(DialogEffectProperty, value);
        }

        #endregion

        #region DialogTitleBarImage

        /// <summary>
        /// The default is null, so getters return no image until an ImageSource is assigned.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarImageProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarImage", typeof(ImageSource),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(null));

        public static ImageSource GetDialogTitleBarImage(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(DialogTitleBarImageProperty);
        }

        public static void SetDialogTitleBarImage(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(DialogTitleBarImageProperty, value);
        }

        #endregion

        #region DialogTitleBarImageMargin

        /// <summary>
        /// Thickness(0d) applies 0 to all four sides.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarImageMarginProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarImageMargin", typeof(Thickness),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(new Thickness(0d)));

        public static Thickness GetDialogTitleBarImageMargin(DependencyObject obj)
        {
            return (Thickness)obj.GetValue(DialogTitleBarImageMarginProperty);
        }

        public static void SetDialogTitleBarImageMargin(DependencyObject obj, Thickness value)
        {
            obj.SetValue(DialogTitleBarImageMarginProperty, value);
        }

        #endregion

        #region TitleBarTextMargin

        /// <summary>
        /// Thickness(10, 0, 10, 0) is left, top, right, bottom: 10 units on the left and right, and
        /// none on the top or bottom. The registered name and both accessors all use
        /// TitleBarTextMargin, without the Dialog prefix, so markup must use that exact name.
        /// </summary>
        public static readonly DependencyProperty TitleBarTextMarginProperty =
            DependencyProperty.RegisterAttached("TitleBarTextMargin", typeof(Thickness),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(new Thickness(10, 0, 10, 0)));

        public static Thickness GetTitleBarTextMargin(DependencyObject obj)
        {
            return (Thickness)obj.GetValue(TitleBarTextMarginProperty);
        }

        public static void SetTitleBarTextMargin(DependencyObject obj, Thickness value)
        {
            obj.SetValue(TitleBarTextMarginProperty, value);
        }

        #endregion

        #region DialogTitleBarForeground

        public static readonly DependencyProperty DialogTitleBarForegroundProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarForeground", typeof(Brush),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(Brushes.White));

        public static Brush GetDialogTitleBarForeground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(DialogTitleBarForegroundProperty);
        }

        public static void SetDialogTitleBarForeground(DependencyObject obj, Brush value)
        {
            obj.SetValue(DialogTitleBarForegroundProperty, value);
        }

        #endregion

        #region DialogTitleBarText

        /// <summary>
        /// The default is string.Empty, so an unset object reads "" and not null. An explicit null
        /// set through SetDialogTitleBarText is still stored and returned as null.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarTextProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarText", typeof(string),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(string.Empty));

        public static string GetDialogTitleBarText(DependencyObject obj)
        {
            return (string)obj.GetValue(DialogTitleBarTextProperty);
        }

        public static void SetDialogTitleBarText(DependencyObject obj, string value)
        {
            obj.SetValue(DialogTitleBarTextProperty, value);
        }

        #endregion

        #region DialogTitleBarTextSize

        /// <summary>
        /// The d suffix is required. The default value's type must match typeof(Double), and an int
        /// literal 15 would make RegisterAttached throw ArgumentException.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarTextSizeProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarTextSize", typeof(Double),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(15d));

        public static double GetDialogTitleBarTextSize(DependencyObject obj)
        {
            return (double)obj.GetValue(DialogTitleBarTextSizeProperty);
        }

        public static void SetDialogTitleBarTextSize(DependencyObject obj, double value)
        {
            obj.SetValue(DialogTitleBarTextSizeProperty, value);
        }

        #endregion

        #region DialogTitleBarButtonSyle

        /// <summary>
        /// The registered name, the field and both accessors all spell DialogTitleBarButtonSyle the
        /// same way, so XAML must use that spelling. The default is null, so no style is supplied
        /// until one is set.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarButtonSyleProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarButtonSyle", typeof(Style),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(null));

        public static Style GetDialogTitleBarButtonSyle(DependencyObject obj)
        {
            return (Style)obj.GetValue(DialogTitleBarButtonSyleProperty);
        }

        public static void SetDialogTitleBarButtonSyle(DependencyObject obj, Style value)
        {
            obj.SetValue(DialogTitleBarButtonSyleProperty, value);
        }

        #endregion

        #region DialogTitleBarHeight

        /// <summary>
        /// The default height of 28d leaves 5 units of space around the default 23-unit title bar
        /// buttons (28 − 23).
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarHeightProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarHeight", typeof(Double),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(28d));

        public static double GetDialogTitleBarHeight(DependencyObject obj)
        {
            return (double)obj.GetValue(DialogTitleBarHeightProperty);
        }

        public static void SetDialogTitleBarHeight(DependencyObject obj, double value)
        {
            obj.SetValue(DialogTitleBarHeightProperty, value);
        }

        #endregion

        #region DialogTitleBarButtonBackground

        /// <summary>
        /// This SolidColorBrush is created once, when the type initializes. The same instance is
        /// returned to every object that leaves the property unset.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarButtonBackgroundProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarButtonBackground", typeof(Brush),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(new SolidColorBrush(Color.FromRgb(11, 74, 186))));

        public static Brush GetDialogTitleBarButtonBackground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(DialogTitleBarButtonBackgroundProperty);
        }

        public static void SetDialogTitleBarButtonBackground(DependencyObject obj, Brush value)
        {
            obj.SetValue(DialogTitleBarButtonBackgroundProperty, value);
        }

        #endregion

        #region DialogTitleBarButtonWidth

        /// <summary>
        /// Width and height both default to 23d, so the default button is square.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarButtonWidthProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarButtonWidth", typeof(Double),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(23d));

        public static double GetDialogTitleBarButtonWidth(DependencyObject obj)
        {
            return (double)obj.GetValue(DialogTitleBarButtonWidthProperty);
        }

        public static void SetDialogTitleBarButtonWidth(DependencyObject obj, double value)
        {
            obj.SetValue(DialogTitleBarButtonWidthProperty, value);
        }

        #endregion

        #region DialogTitleBarButtonHeight

        public static readonly DependencyProperty DialogTitleBarButtonHeightProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarButtonHeight", typeof(Double),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(23d));

        public static double GetDialogTitleBarButtonHeight(DependencyObject obj)
        {
            return (double)obj.GetValue(DialogTitleBarButtonHeightProperty);
        }

        public static void SetDialogTitleBarButtonHeight(DependencyObject obj, double value)
        {
            obj.SetValue(DialogTitleBarButtonHeightProperty, value);
        }

        #endregion

        #region DialogTitleBarButtonImageHeight

        /// <summary>
        /// The default image is 8 units tall against a 23-unit button height, which leaves 15 units
        /// of vertical space.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarButtonImageHeightProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarButtonImageHeight", typeof(Double),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(8d));

        public static double GetDialogTitleBarButtonImageHeight(DependencyObject obj)
        {
            return (double)obj.GetValue(DialogTitleBarButtonImageHeightProperty);
        }

        public static void SetDialogTitleBarButtonImageHeight(DependencyObject obj, double value)
        {
            obj.SetValue(DialogTitleBarButtonImageHeightProperty, value);
        }

        #endregion

        #region DialogTitleBarButtonImageWidth

        /// <summary>
        /// The default image is 7 units wide against a 23-unit button width, which leaves 16 units
        /// of horizontal space. The default image is therefore one unit taller than it is wide.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarButtonImageWidthProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarButtonImageWidth", typeof(Double),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(7d));

        public static double GetDialogTitleBarButtonImageWidth(DependencyObject obj)
        {
            return (double)obj.GetValue(DialogTitleBarButtonImageWidthProperty);
        }

        public static void SetDialogTitleBarButtonImageWidth(DependencyObject obj, double value)
        {
            obj.SetValue(DialogTitleBarButtonImageWidthProperty, value);
        }

        #endregion

        #region DialogTitleBarButtonImageSource

        /// <summary>
        /// The default is null. This property and the hover variant below are independent, so
        /// setting one does not fill in the other.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarButtonCloseImageSourceProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarButtonCloseImageSource", typeof(ImageSource),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(null));

        public static ImageSource GetDialogTitleBarButtonCloseImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(DialogTitleBarButtonCloseImageSourceProperty);
        }

        public static void SetDialogTitleBarButtonCloseImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(DialogTitleBarButtonCloseImageSourceProperty, value);
        }

        #endregion

        #region DialogTitleBarButtonCloseHoverImageSource

        /// <summary>
        /// The default is null, like the normal close image. An object that sets only the normal
        /// close image still reads null here.
        /// </summary>
        public static readonly DependencyProperty DialogTitleBarButtonCloseHoverImageSourceProperty =
            DependencyProperty.RegisterAttached("DialogTitleBarButtonCloseHoverImageSource", typeof(ImageSource),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(null));

        public static ImageSource GetDialogTitleBarButtonCloseHoverImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(DialogTitleBarButtonCloseHoverImageSourceProperty);
        }

        public static void SetDialogTitleBarButtonCloseHoverImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(DialogTitleBarButtonCloseHoverImageSourceProperty, value);
        }

        #endregion

        #region RenderOptionsBitmapScalingModeProperty


        /// <summary>
        /// This stores a BitmapScalingMode as an ordinary attached value. Registering or setting it
        /// here does not by itself change RenderOptions on the object, and the default is
        /// BitmapScalingMode.Unspecified.
        /// </summary>
        public static readonly DependencyProperty RenderOptionsBitmapScalingModeProperty =
            DependencyProperty.RegisterAttached("RenderOptionsBitmapScalingMode", typeof(BitmapScalingMode),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(BitmapScalingMode.Unspecified));

        public static BitmapScalingMode GetRenderOptionsBitmapScalingMode(DependencyObject obj)
        {
            return (BitmapScalingMode)obj.GetValue(RenderOptionsBitmapScalingModeProperty);
        }

        public static void SetRenderOptionsBitmapScalingMode(DependencyObject obj, BitmapScalingMode value)
        {
            obj.SetValue(RenderOptionsBitmapScalingModeProperty, value);
        }

        #endregion

        #region DialogIsCloseButtonProperty

        /// <summary>
        /// Defaults to true, so an object reads true unless it sets false explicitly. The
        /// typeof(Boolean) registration and the bool accessors refer to the same type.
        /// </summary>
        public static readonly DependencyProperty DialogIsCloseButtonProperty =
            DependencyProperty.RegisterAttached("DialogIsCloseButton", typeof(Boolean),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(true));

        public static bool GetDialogIsCloseButton(DependencyObject obj)
        {
            return (bool)obj.GetValue(DialogIsCloseButtonProperty);
        }

        public static void SetDialogIsCloseButton(DependencyObject obj, bool value)
        {
            obj.SetValue(DialogIsCloseButtonProperty, value);
        }

        #endregion

        #region DialogCloseCommandProperty

        /// <summary>
        /// The default is null. This class only stores the ICommand and never calls Execute or
        /// CanExecute on it.
        /// </summary>
        public static readonly DependencyProperty DialogCloseCommandProperty =
            DependencyProperty.RegisterAttached("DialogCloseCommand", typeof(ICommand),
            typeof(DialogControlDictionaryProperties),
            new UIPropertyMetadata(null));

        public static ICommand GetDialogCloseCommand(DependencyObject obj)
        {
            return (ICommand)obj.GetValue(DialogCloseCommandProperty);
        }

        public static void SetDialogCloseCommand(DependencyObject obj, ICommand value)
        {
            obj.SetValue(DialogCloseCommandProperty, value);
        }

        #endregion
    }
}
