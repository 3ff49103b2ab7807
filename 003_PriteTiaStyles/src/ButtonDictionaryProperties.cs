namespace PriteTia.Styles
{
    using System.Windows;
    using System.Windows.Media;

    /// <summary>
    /// Defines attached properties in the scope of the ButtonDictionary.
    /// </summary>
    public class ButtonDictionaryProperties
    {
        /// <summary>
        /// Attached property used specifically in the styles contained in the ButtonDictionary to define the corner
        /// radius of the relevant shadow.
        /// </summary>
        public static readonly DependencyProperty ButtonShadowCornerRadiusProperty =
            DependencyProperty.RegisterAttached(
                "ButtonShadowCornerRadius",
                typeof(CornerRadius),
                typeof(ButtonDictionaryProperties),
                new UIPropertyMetadata(new CornerRadius(0)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ButtonDictionary to define the outer
        /// corner radius of the Button.
        /// </summary>
        public static readonly DependencyProperty ButtonCornerRadiusProperty =
            DependencyProperty.RegisterAttached(
                "ButtonCornerRadius",
                typeof(CornerRadius),
                typeof(ButtonDictionaryProperties),
                new UIPropertyMetadata(new CornerRadius(0)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ButtonDictionary to define the inner
        /// corner radius of the Button.
        /// </summary>
        public static readonly DependencyProperty ButtonInnerCornerRadiusProperty =
            DependencyProperty.RegisterAttached(
                "ButtonInnerCornerRadius",
                typeof(CornerRadius),
                typeof(ButtonDictionaryProperties),
                new UIPropertyMetadata(new CornerRadius(0)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ButtonDictionary to define the brush of
        /// the shadow.
        /// </summary>
        public static readonly DependencyProperty ButtonShadowBrushProperty =
            DependencyProperty.RegisterAttached(
                "ButtonShadowBrush",
                typeof(Brush),
                typeof(ButtonDictionaryProperties),
                new UIPropertyMetadata(Brushes.Gray));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ButtonDictionary to define the
        /// background that is used, when the mouse is over the button.
        /// </summary>
        public static readonly DependencyProperty ButtonMouseOverBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "ButtonMouseOverBackground",
                typeof(Brush),
                typeof(ButtonDictionaryProperties),
                new UIPropertyMetadata(Brushes.SlateBlue));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ButtonDictionary to define the
        /// background that is used, when the button is pressed.
        /// </summary>
        public static readonly DependencyProperty ButtonPressedBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "ButtonPressedBackground",
                typeof(Brush),
                typeof(ButtonDictionaryProperties),
                new UIPropertyMetadata(Brushes.DarkGray));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ButtonDictionary to define the
        /// background that is used, when the button is disabled.
        /// </summary>
        public static readonly DependencyProperty ButtonDisabledBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "ButtonDisabledBackground",
                typeof(Brush),
                typeof(ButtonDictionaryProperties),
                new UIPropertyMetadata(Brushes.LightGray));

        /// <summary>
        /// Gets the ButtonShadowCornerRadius property. This dependency property defines the corner radius of the
        /// relevant shadow.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static CornerRadius GetButtonShadowCornerRadius(DependencyObject obj)
        {
            // The cast always succeeds because the property is registered as CornerRadius, so
            // SetValue rejects any other type. With no value set, this returns the registered
            // default of 0 on every corner.
            return (CornerRadius)obj.GetValue(ButtonShadowCornerRadiusProperty);
        }

        /// <summary>
        /// Sets the ButtonShadowCornerRadius property. This dependency property defines the corner radius of the
        /// relevant shadow.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetButtonShadowCornerRadius(DependencyObject obj, CornerRadius value)
        {
            // Setting this does not change ButtonCornerRadius or ButtonInnerCornerRadius. The
            // shadow radius is kept separately, so the style must set it to match the button's
            // outer shape.
            obj.SetValue(ButtonShadowCornerRadiusProperty, value);
        }

        /// <summary>
        /// Gets the ButtonCornerRadiusProperty. This dependency property defines the outer corner radius of the
        /// Button.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static CornerRadius GetButtonCornerRadius(DependencyObject obj)
        {
            // With no value set, this returns a radius of 0, which gives square corners.
            return (CornerRadius)obj.GetValue(ButtonCornerRadiusProperty);
        }

        /// <summary>
        /// Sets the ButtonCornerRadiusProperty. This dependency property defines the  outer corner radius of the
        /// Button.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetButtonCornerRadius(DependencyObject obj, CornerRadius value)
        {
            // The outer and inner radii are independent properties, and neither is derived from
            // the other. A change here therefore has to be mirrored in ButtonInnerCornerRadius if
            // the two borders should stay concentric.
            obj.SetValue(ButtonCornerRadiusProperty, value);
        }

        /// <summary>
        /// Gets the ButtonInnerCornerRadiusProperty. This dependency property defines the inner corner radius of the
        /// Button.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static CornerRadius GetButtonInnerCornerRadius(DependencyObject obj)
        {
            // With no value set, this returns a radius of 0, the same default as the outer radius.
            return (CornerRadius)obj.GetValue(ButtonInnerCornerRadiusProperty);
        }

        /// <summary>
        /// Sets the ButtonInnerCornerRadiusProperty. This dependency property defines the inner corner radius of the
        /// Button.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetButtonInnerCornerRadius(DependencyObject obj, CornerRadius value)
        {
            // This stores the value as given. Nothing checks it against the outer radius.
            obj.SetValue(ButtonInnerCornerRadiusProperty, value);
        }

        /// <summary>
        /// Gets the ButtonShadowBrush property. This dependency property defines the brush of the shadow.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetButtonShadowBrush(DependencyObject obj)
        {
            // This can return null if a null brush was set explicitly. Without a value it returns
            // the registered default, Brushes.Gray.
            return (Brush)obj.GetValue(ButtonShadowBrushProperty);
        }

        /// <summary>
        /// Sets the ButtonShadowBrush property. This dependency property defines the brush of the shadow.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetButtonShadowBrush(DependencyObject obj, Brush value)
        {
            // A null value is stored as is, and it does not fall back to the default brush. Only
            // clearing the value restores the default.
            obj.SetValue(ButtonShadowBrushProperty, value);
        }

        /// <summary>
        /// Gets the ButtonMouseOverBackground property. This dependency property defines the background, that is
        /// used, when the mouse is over the button.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetButtonMouseOverBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.SlateBlue.
            return (Brush)obj.GetValue(ButtonMouseOverBackgroundProperty);
        }

        /// <summary>
        /// Sets the ButtonMouseOverBackground property. This dependency property defines the background, that is used,
        /// when the mouse is over the button.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetButtonMouseOverBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and then the hover state has no background brush.
            obj.SetValue(ButtonMouseOverBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the ButtonPressedBackground property. This dependency property defines the background, that is used,
        /// when the button is pressed.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetButtonPressedBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.DarkGray.
            return (Brush)obj.GetValue(ButtonPressedBackgroundProperty);
        }

        /// <summary>
        /// Sets the ButtonPressedBackground property. This dependency property defines the background, that is used,
        /// when the button is pressed.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetButtonPressedBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and then the pressed state has no background brush.
            obj.SetValue(ButtonPressedBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the ButtonDisabledBackground property. This dependency property defines the background, that is used,
        /// when the button is disabled.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetButtonDisabledBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.LightGray.
            return (Brush)obj.GetValue(ButtonDisabledBackgroundProperty);
        }

        /// <summary>
        /// Sets the ButtonDisabledBackground property. This dependency property defines the background, that is used,
        /// when the button is disabled.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetButtonDisabledBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and then the disabled state has no background
            // brush.
            obj.SetValue(ButtonDisabledBackgroundProperty, value);
        }
    }
}
